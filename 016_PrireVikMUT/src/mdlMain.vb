''' <summary>
''' The program's start: reads startup.xml from the working directory and opens the main window.
''' </summary>
Public Module mdlMain

    Public mstrTitle As String

    Public Sub Main()

        Dim objXMLStartup As New System.Xml.XmlDocument

        objXMLStartup.Load("startup.xml")
        mstrTitle = objXMLStartup.SelectSingleNode("/splash/title").InnerText

        Application.EnableVisualStyles()
        Application.Run(New frmMain)

    End Sub

End Module
