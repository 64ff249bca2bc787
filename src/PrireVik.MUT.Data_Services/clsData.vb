Imports PrireVik.MUT.Meter
Imports PrireVik.MUT.RLC_SQL_Services
Imports PrireVik.MUT.User

''' <summary>
''' Everything the screens, the communications and the file services work on: the logged-on user,
''' the meter, its categories and one clsSQL that all of them share. Set the SQL connection
''' properties before the first database call; the connection is made once, with the values then set.
''' </summary>
Public Class clsData

#Region " Declarations "

    Private Const MiscellaneousCategory As String = "Miscellaneous"

    Private mobjSQL As clsSQL

    Private mobjUser As clsUser

    Private mobjMeter As clsMeterInformation

    Private mobjCategories As clsCategories

    Private mstrCulture As String

    Private mblnConfigMode As Boolean

    Private mblnFileEncrypt As Boolean

    Private mstrCurrentError As String = ""

    Private mastrSeenErrors() As String = {"", "", "", ""}

#End Region

#Region " Properties "

    Public ReadOnly Property SQL() As clsSQL
        Get
            Return mobjSQL
        End Get
    End Property

    Public ReadOnly Property User() As clsUser
        Get
            Return mobjUser
        End Get
    End Property

    Public ReadOnly Property Meter() As clsMeterInformation
        Get
            Return mobjMeter
        End Get
    End Property

    ''' <summary>
    ''' Categories only ever grow, so a host replaces them with a new clsCategories before loading
    ''' another meter or file. The new one is given this SQL, Meter, ConfigMode and Culture.
    ''' </summary>
    Public Property Categories() As clsCategories
        Get
            Return mobjCategories
        End Get
        Set(ByVal Value As clsCategories)
            mobjCategories = Value
            With mobjCategories
                .SQL = mobjSQL
                .Meter = mobjMeter
                .ConfigMode = mblnConfigMode
                .Culture = mstrCulture
            End With
        End Set
    End Property

    ''' <summary>
    ''' The attributes of the Miscellaneous category that RefreshMiscAttributes builds, or an empty
    ''' set before it has run. Never Nothing.
    ''' </summary>
    Public ReadOnly Property MiscAttributes() As clsAttributes
        Get
            If mobjCategories.Exists(MiscellaneousCategory) Then
                Return mobjCategories.Item(MiscellaneousCategory).Attributes
            Else
                Return New clsAttributes
            End If
        End Get
    End Property

    Public Property FileEncrypt() As Boolean
        Get
            Return mblnFileEncrypt
        End Get
        Set(ByVal Value As Boolean)
            mblnFileEncrypt = Value
        End Set
    End Property

    Public Property Culture() As String
        Get
            Return mstrCulture
        End Get
        Set(ByVal Value As String)
            mstrCulture = Value
            mobjCategories.Culture = Value
        End Set
    End Property

    Public Property ConfigMode() As Boolean
        Get
            Return mblnConfigMode
        End Get
        Set(ByVal Value As Boolean)
            mblnConfigMode = Value
            mobjCategories.ConfigMode = Value
        End Set
    End Property

    ''' <summary>
    ''' The error most lately recorded by the user, the SQL services, the categories or the meter,
    ''' checked in that order. None of them clears its error, so an error counts as new when its
    ''' text differs from the one last seen; without a new one the last error given is given again.
    ''' </summary>
    Public ReadOnly Property CurrentError() As String
        Get
            Dim astrErrors() As String = {mobjUser.CurrentError, mobjSQL.CurrentError, mobjCategories.CurrentError, mobjMeter.CurrentError}
            Dim intIndex As Integer
            Dim strNewError As String = ""
            For intIndex = 0 To astrErrors.Length - 1
                If astrErrors(intIndex) Is Nothing Then astrErrors(intIndex) = ""
                If strNewError = "" And astrErrors(intIndex) <> mastrSeenErrors(intIndex) Then
                    strNewError = astrErrors(intIndex)
                End If
            Next
            mastrSeenErrors = astrErrors
            If strNewError <> "" Then
                mstrCurrentError = strNewError
            End If
            Return mstrCurrentError
        End Get
    End Property

#End Region

    Public Sub New()
        mobjSQL = New clsSQL
        mobjUser = New clsUser
        mobjUser.SQL = mobjSQL
        mobjMeter = New clsMeterInformation
        mobjMeter.SQL = mobjSQL
        Categories = New clsCategories
    End Sub

End Class
