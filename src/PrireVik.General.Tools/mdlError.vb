''' <summary>
''' Error helpers shared by the meter classes. They import this module but call none of its members,
''' so it holds none.
''' </summary>
Public Module mdlError

End Module
