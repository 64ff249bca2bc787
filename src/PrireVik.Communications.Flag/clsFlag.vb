Option Explicit On

''' <summary>
''' The flag the communications layer drives: the IEC sign-on (identification, option select,
''' baud switch, then the P0 password seed or the data read-out block) and the password
''' telegrams that gain each access level. Reads, writes and sign-off are the base's. Failures
''' return False and leave the reason in ErrorObj.
''' </summary>
Public Class clsFlag
    Inherits clsFlagBase

    ''' <summary>
    ''' Raised when the port settings change: on the base's sign-off rate change and on the baud
    ''' switch after the option select.
    ''' </summary>
    Public Event SettingsChange()

    ''' <summary>
    ''' Seconds of silence that end the identification, the P0 telegram and the read-out block.
    ''' </summary>
    Private Const SignOnTimeout As Double = 2

#Region "Properties"

    ''' <summary>
    ''' Milliseconds waited after the identification before the option select is sent.
    ''' </summary>
    Public Property SignOnDelay() As Integer
        Get
            Return m_intSignOnDelay
        End Get
        Set(intSignOnDelay As Integer)
            m_intSignOnDelay = intSignOnDelay
        End Set
    End Property

    ''' <summary>
    ''' The seconds SignOff waits after each B0 for the meter's NAK.
    ''' </summary>
    Public Property SignOffDelay() As Integer
        Get
            Return m_intSignOffDelay
        End Get
        Set(intSignOffDelay As Integer)
            m_intSignOffDelay = intSignOffDelay
        End Set
    End Property

    ''' <summary>
    ''' When False, an identification whose length differs from the valid sign-on length fails
    ''' the sign-on. A valid length of 0 is not checked.
    ''' </summary>
    Public Property DontCheckSignOnLength() As Boolean
        Get
            Return m_blnDontCheckSignOnLength
        End Get
        Set(blnDontCheck As Boolean)
            m_blnDontCheckSignOnLength = blnDontCheck
        End Set
    End Property

    ''' <summary>
    ''' The same check for the reply to the option select (the P0 telegram or read-out block).
    ''' </summary>
    Public Property DontCheckSignOnResponseLength() As Boolean
        Get
            Return m_blnDontCheckSignOnResponseLength
        End Get
        Set(blnDontCheck As Boolean)
            m_blnDontCheckSignOnResponseLength = blnDontCheck
        End Set
    End Property

    ''' <summary>
    ''' Milliseconds waited after every receive before the next send.
    ''' </summary>
    Public Property TurnAroundDelay() As Integer
        Get
            Return m_intTurnAroundDelay
        End Get
        Set(intTurnAroundDelay As Integer)
            m_intTurnAroundDelay = intTurnAroundDelay
        End Set
    End Property

    ''' <summary>
    ''' The password the P1/P2 telegrams carry. The meter receives it upper-cased.
    ''' </summary>
    Public Property FlagPassword() As String
        Get
            Return m_strFlagPassword
        End Get
        Set(strFlagPassword As String)
            m_strFlagPassword = strFlagPassword
        End Set
    End Property

    Public ReadOnly Property ErrorObj() As ErrorObject
        Get
            Return m_objErrorObject
        End Get
    End Property

#End Region

#Region "Sign On"

    ''' <summary>
    ''' Opens the port at the sign-on rate, sends /?address! and returns the meter's
    ''' identification (/XXXZ..., CR LF included) in strIdent. The option select ACK 0 Z Y then
    ''' asks for programming mode (Y=1) or data read-out (Y=0, blnReadOut). With blnSwitchBaud,
    ''' Z is the forced rate's character (or the meter's own, capped at the maximum rate, for
    ''' BaudSwitching) and the port changes to that rate; without it, Z keeps the sign-on rate.
    ''' In programming mode the meter answers with SOH P0 STX (seed) ETX BCC: the seed is kept
    ''' for PA access and returned in strResponse. In read-out mode strResponse returns the data
    ''' block between STX and ETX.
    ''' </summary>
    Public Function SignOn(ByRef strIdent As String, ByRef strResponse As String, ByVal blnSwitchBaud As Boolean, _
        Optional ByVal blnReadOut As Boolean = False, Optional ByVal strDeviceAddress As String = "") As Boolean
        Dim intBaud As Integer
        Dim strRx As String = ""

        Try
            strIdent = ""
            strResponse = ""
            m_strSeed = ""
            m_msc.BaudRate = m_intSignonBaudRate
            If Not OpenPort() Then Return False

            With m_objChars
                ' While signing on, ReceiveData ends the identification at its CR LF.
                m_blnSigningOn = True
                If Not Send("/?" & strDeviceAddress & "!" & .CR & .LF) Then Return False
                If Not ReceiveData(strIdent, 0, SignOnTimeout) Then Return False
                m_blnSigningOn = False
                If Not m_blnDontCheckSignOnLength AndAlso Not CheckLength(strIdent, m_intValidSignOnLength) Then Return False

                ' The IEC baud characters 0 to 6 stand for 300 * 2^Z; the list positions
                ' baud300 to baud9600 equal them. Rates without a character take the meter's.
                Select Case m_ForceBaudRate
                    Case BaudRates.baud300 To BaudRates.baud9600
                        intBaud = CInt(m_ForceBaudRate)
                    Case BaudRates.baud19200
                        intBaud = 6
                    Case Else
                        intBaud = Math.Min(CInt(Val(strIdent.Substring(4, 1))), CInt(Math.Log(m_intMaxBaudRate / 300, 2)))
                End Select
                If Not blnSwitchBaud Then intBaud = CInt(Math.Log(m_intSignonBaudRate / 300, 2))

                Snooze(m_intSignOnDelay)
                If Not Send(.ACK & "0" & intBaud & IIf(blnReadOut, "0", "1") & .CR & .LF) Then Return False
                If m_msc.BaudRate <> 300 * 2 ^ intBaud Then
                    m_msc.BaudRate = CInt(300 * 2 ^ intBaud)
                    RaiseEvent SettingsChange()
                End If

                If Not ReceiveData(strRx, 0, SignOnTimeout) Then Return False
                If Not CheckBCC(strRx) Then
                    LogError("The BCC of the sign on response is invalid <" & strRx & ">", "BralerioFlag.Flag.SignOn")
                    Return False
                End If
                If Not m_blnDontCheckSignOnResponseLength AndAlso Not CheckLength(strRx, m_intValidSignOnResponseLength) Then Return False

                If blnReadOut Then
                    strResponse = strRx.Substring(1, strRx.Length - 3)
                Else
                    m_strSeed = strRx.Substring(strRx.IndexOf("(") + 1, strRx.LastIndexOf(")") - strRx.IndexOf("(") - 1)
                    strResponse = m_strSeed
                End If
            End With
            Return True

        Catch ex As Exception
            LogError(ex.Message, "BralerioFlag.Flag.SignOn")
            Return False
        Finally
            m_blnSigningOn = False
        End Try
    End Function

    ''' <summary>
    ''' True when no valid length is set or strData has it; otherwise logs which way it differs.
    ''' </summary>
    Private Function CheckLength(ByVal strData As String, ByVal intValidLength As Integer) As Boolean
        If intValidLength = 0 Or strData.Length = intValidLength Then Return True
        LogError("Response " & IIf(strData.Length < intValidLength, "shorter", "longer") & " than expected <" & strData & ">", "BralerioFlag.Flag.SignOn")
        Return False
    End Function

#End Region

#Region "Access"

    Public Function GetP1() As Boolean
        Return SendPassword("P1", m_strFlagPassword, "Failed To Gain P1 Access")
    End Function

    Public Function GetP2() As Boolean
        Return SendPassword("P2", m_strFlagPassword, "Failed To Gain P2 Access")
    End Function

    Public Function GetRLCP1() As Boolean
        Return SendPassword("P1", m_strFlagPassword, "Failed To Gain P1 Access")
    End Function

    Public Function GetRLCP2() As Boolean
        Return SendPassword("P2", m_strFlagPassword, "Failed To Gain P2 Access")
    End Function

    Public Function GetRLCP3() As Boolean
        Return SendPassword("P3", m_strFlagPassword, "Failed To Gain P3 Access")
    End Function

    Public Function GetRLCP4() As Boolean
        Return SendPassword("P4", m_strFlagPassword, "Failed To Gain P4 Access")
    End Function

    ''' <summary>
    ''' PA access answers the seed the meter sent in its P0 telegram.
    ''' </summary>
    Public Function GetPA() As Boolean
        If m_strSeed = "" Then
            LogError("Failed To Gain PA Access - No Password Seed Set", "BralerioFlag.Flag.GetPA")
            Return False
        End If
        Return SendPassword("P2", m_strSeed, "Failed To Gain PA Access")
    End Function

    Public Function GetRLCPA() As Boolean
        If m_strSeed = "" Then
            LogError("Failed To Gain RLC PA Access - No Password Seed Set", "BralerioFlag.Flag.GetRLCPA")
            Return False
        End If
        Return SendPassword("P2", m_strSeed, "Failed To Gain RLC PA Access")
    End Function

    ''' <summary>
    ''' Sends SOH cc STX (password) ETX BCC and waits for the meter's ACK.
    ''' </summary>
    Private Function SendPassword(ByVal strCommand As String, ByVal strPassword As String, ByVal strFailure As String) As Boolean
        Dim strSend As String
        Try
            If strPassword = "" Then
                LogError("Flag Password Is Not Set", "BralerioFlag.Flag.Get" & strCommand)
                Return False
            End If
            With m_objChars
                strSend = .SOH & strCommand & .STX & "(" & strPassword & ")" & .ETX
            End With
            AddBCC(strSend)
            If Send(strSend) AndAlso GetChar(m_objChars.ACK, mdblAckTimeout) Then Return True
            LogError(strFailure, "BralerioFlag.Flag.Get" & strCommand)
            Return False
        Catch ex As Exception
            LogError(ex.Message, "BralerioFlag.Flag.Get" & strCommand)
            Return False
        End Try
    End Function

#End Region

    Private Sub clsFlag_FlagSettingsChange() Handles MyBase.FlagSettingsChange
        RaiseEvent SettingsChange()
    End Sub

End Class
