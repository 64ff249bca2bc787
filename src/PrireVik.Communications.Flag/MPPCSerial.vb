' Drives an MPPC device over the serial link provided by clsFlagBase, wrapping the base's
' WriteData and ReceiveData calls into command and block reads and writes. Each operation sends
' first, then waits up to ResponseTimeout for a reply through ReceiveMPPCString, which rejects a
' lone NAK or a bad BCC and trims the frame. StripAddress then cuts the reply down again, and the
' write methods judge success by comparing that remainder with "BB", or also "00" for blocks.
' Failures are recorded in LastError, often quoting the Description of the base's ErrorObject, a
' small description-and-source holder.
Option Strict On
Imports System.IO.Ports
Public Class clsMPPCFlag
  Inherits clsFlagBase

  ''' <summary>
  ''' Bytes per block; WriteMPPCBlock sends at most twice this many data characters, so 32 with the
  ''' default.
  ''' </summary>
  Private m_intMPPCBlockSize As Integer = 16
  ''' <summary>
  ''' Width the block address is zero-padded to in WriteMPPCBlock; longer addresses are sent whole
  ''' because PadLeft never truncates.
  ''' </summary>
  Private m_intBlockAddressLength As Integer = 4
  ''' <summary>
  ''' Passed as the seconds timeout of every ReceiveMPPCString call made by the read and write
  ''' methods.
  ''' </summary>
  Private m_intResponseTimeout As Integer = 5
  ''' <summary>
  ''' Assigned only on failure paths of the read and write methods and never cleared on success, so
  ''' it can still describe an earlier call.
  ''' </summary>
  Private m_strLastError As String
  Public ReadOnly Property LastError() As String
    Get
      Return m_strLastError
    End Get
  End Property
  Public ReadOnly Property ErrorObj() As ErrorObject
    Get
      Return m_objErrorObject
    End Get
  End Property

  Public Property MPPCBlockAddressLength() As Integer
    Get
      Return m_intBlockAddressLength
    End Get
    Set(ByVal value As Integer)
      m_intBlockAddressLength = value
    End Set
  End Property
  Public Property MPPCBlockSize() As Integer
    Get
      Return m_intMPPCBlockSize
    End Get
    Set(ByVal value As Integer)
      ' The integer is cast straight into the base enum, and Visual Basic does not check that the
      ' value is a defined member. The field's initial 16 does not pass through here, so the base
      ' sizes change only when this setter runs.
      m_intMPPCBlockSize = value
      ReadBlockSize = CType(m_intMPPCBlockSize, ReadWriteBlockSize)
      WriteBlockSize = CType(m_intMPPCBlockSize, ReadWriteBlockSize)
    End Set
  End Property
  Public Property ResponseTimeout() As Integer
    Get
      Return m_intResponseTimeout
    End Get
    Set(ByVal value As Integer)
      m_intResponseTimeout = value
    End Set
  End Property

  ''' <summary>
  ''' Pass-through to the base's acknowledgement timeout field.
  ''' </summary>
  Public Property ACKTimeout() As Double
    Get
      Return MyBase.mdblAckTimeout
    End Get
    Set(ByVal value As Double)
      MyBase.mdblAckTimeout = value
    End Set
  End Property
  ''' <summary>
  ''' Returns True only when data arrived and its BCC checks out; on every False path strResponse
  ''' keeps its old value and strError says why, including any exception message.
  ''' </summary>
  Public Function ReceiveMPPCString(ByRef strResponse As String, ByRef strError As String, Optional ByVal CharCount As Integer = 0, Optional ByVal dblTimeoutSeconds As Double = -1) As Boolean
    Dim strTmp As String = ""
    Try
      If MyBase.ReceiveData(strTmp, CharCount, dblTimeoutSeconds, -1) Then
        If strTmp.Length = 1 Then
          If strTmp = m_objChars.NAK Then
            ReceiveMPPCString = False
            strError = "NAK Received During Read"
            Exit Function
          End If
        End If
        If MyBase.CheckBCC(strTmp) = False Then
          strError = "Invalid BCC In Response: <" & strTmp & ">"
          ReceiveMPPCString = False
        Else
          ' Frames over five characters lose their first four and last two, so a 10-character
          ' reply yields characters 5 to 8. Shorter frames are returned untouched.
          If Len(strTmp) > 5 Then
            strResponse = Mid(strTmp, 5, Len(strTmp) - 6)
          Else
            strResponse = strTmp
          End If
          Return True
        End If
      Else
        strError = "No Data Returned"
        ReceiveMPPCString = False
      End If
    Catch ex As Exception
      strError = ex.Message
      ReceiveMPPCString = False
    End Try

  End Function

  Public Function WriteMPPCCommand(ByVal pstrCommandAddress As String, ByVal pstrData As String) As Boolean
    Dim strError As String = ""
    Dim strResponse As String = ""
    Dim strData As String
    Dim strResponseData As String
    Dim blnSuccess As Boolean = False

    strData = pstrData
    ' Always Force A Block Size Of 256 To Force A Serial Turn Around Delay

    Dim oldWriteBlockSize As clsFlagBase.ReadWriteBlockSize = MyBase.WriteBlockSize
    ' Both write methods save the caller's block size and restore it before returning.
    MyBase.WriteBlockSize = clsFlagBase.ReadWriteBlockSize.block256Bytes

    If WriteData(pstrCommandAddress, strData) Then
      If Me.ReceiveMPPCString(strResponse, strError, 0, m_intResponseTimeout) Then
        ' StripAddress rewrites strResponse through ByRef and hands its first four characters to
        ' strResponseData, so the "BB" test sees only characters 6 to Len-1 of the trimmed reply;
        ' an 8-character trimmed reply "AAAA:BBx" passes.
        strResponseData = StripAddress(strResponse)
        If strResponse = "BB" Then
          blnSuccess = True
        Else
          m_strLastError = "Invalid Response From The MPPC (" & strResponse & ")"
        End If

      Else
        m_strLastError = "Failed To Receive A Valid Response From The MPPC (" & strError & ")"
      End If
    Else
      ' WriteData reports its failure through the base's ErrorObject, so its Description is copied
      ' here.
      m_strLastError = "Failed To Send Command (" & m_objErrorObject.Description & ")"

    End If
    MyBase.WriteBlockSize = oldWriteBlockSize
    Return blnSuccess
  End Function

  Public Function WriteMPPCBlock(ByVal pstrCommandAddress As String, ByVal pstrAddress As String, ByVal pstrData As String) As Boolean
    Dim strError As String = ""
    Dim strResponse As String = ""
    Dim strData As String
    Dim strResponseData As String
    Dim blnSuccess As Boolean = False

    ' Always Force A Block Size Of 256 To Force A Serial Turn Around Delay
    strData = pstrAddress.PadLeft(m_intBlockAddressLength, "0"c)
    ' With the defaults, address "1A" and a long data string give "001A" followed by the first 32
    ' data characters; shorter data is sent as it is.
    strData = strData & Mid(pstrData, 1, m_intMPPCBlockSize * 2)

    Dim oldWriteBlockSize As clsFlagBase.ReadWriteBlockSize = MyBase.WriteBlockSize
    MyBase.WriteBlockSize = clsFlagBase.ReadWriteBlockSize.block256Bytes

    If WriteData(pstrCommandAddress, strData) Then
      If Me.ReceiveMPPCString(strResponse, strError, 0, m_intResponseTimeout) Then
        strResponseData = StripAddress(strResponse)
        ' Either "BB" or "00" counts as success, compared after StripAddress has rewritten
        ' strResponse as in WriteMPPCCommand.
        If strResponse = "BB" Or strResponse = "00" Then
          blnSuccess = True
        Else
          m_strLastError = "Fail Response From MPPC (" & strResponse & ")"
        End If

      Else
        m_strLastError = "Failed To Receive A Valid Response From The MPPC (" & strError & ")"
      End If
    Else
      m_strLastError = "Failed To Send MPPC Data Block (" & m_objErrorObject.Description & ")"

    End If
    MyBase.WriteBlockSize = oldWriteBlockSize
    Return blnSuccess
  End Function

  ''' <summary>
  ''' Unlike the writes, sends the address without padding and leaves the block size unchanged. On
  ''' success pstrData gets the reply left after StripAddress; on failure it keeps its value and the
  ''' result stays False.
  ''' </summary>
  Public Function ReadMPPCBlock(ByVal pstrCommandAddress As String, ByVal pstrAddress As String, ByRef pstrData As String) As Boolean

    Dim strError As String = ""
    Dim strResponse As String = ""
    Dim strResponseData As String

    ReadMPPCBlock = False

    If WriteData(pstrCommandAddress, pstrAddress) Then
      If Me.ReceiveMPPCString(strResponse, strError, 0, m_intResponseTimeout) Then  ' Receive Response Raw
        strResponseData = StripAddress(strResponse)
        pstrData = strResponse
        Return True
      Else
        m_strLastError = "Failed To Receive A Valid Response From The MPPC (" & strError & ")"
      End If
    Else
      m_strLastError = "Failed To Read MPPC Data Block (" & m_objErrorObject.Description & ")"

    End If

  End Function


  Public Function ReadMPPCCommand(ByVal pstrCommandAddress As String, ByRef pstrData As String, ByVal pstrCommandParam As String) As Boolean
    Dim strError As String = ""
    Dim strResponse As String = ""
    Dim strResponseData As String


    ReadMPPCCommand = False


    ' Only this call passes a third argument to WriteData, a Short of 1; the reply is then
    ' stripped and returned as in ReadMPPCBlock.
    If WriteData(pstrCommandAddress, pstrCommandParam, CType(1, Short)) Then
      If Me.ReceiveMPPCString(strResponse, strError, 0, m_intResponseTimeout) Then  ' Receive Response Raw
        strResponseData = StripAddress(strResponse)
        pstrData = strResponse
        Return True
      Else
        m_strLastError = "Failed To Receive A Valid Response From The MPPC (" & strError & ")"
      End If
    Else
      m_strLastError = "Failed To Send Command (" & m_objErrorObject.Description & ")"

    End If
  End Function


  ''' <summary>
  ''' Convenience overload that sends "01" as the command parameter.
  ''' </summary>
  Public Function ReadMPPCCommand(ByVal pstrCommandAddress As String, ByRef pstrData As String) As Boolean
    Return Me.ReadMPPCCommand(pstrCommandAddress, pstrData, "01")

  End Function

  ''' <summary>
  ''' Takes the first 4 characters as the address and, through ByRef, leaves the caller's string
  ''' holding characters 6 to Len-1. For example, a 10-character "AAAA:DDDDX" returns "AAAA" and
  ''' leaves "DDDD". Inputs of 6 characters or fewer leave an empty string.
  ''' </summary>
  Private Function StripAddress(ByRef pstrData As String) As String
    Dim strData As String

    strData = Mid$(pstrData, 1, 4)
    ' Math.Max keeps the length from going negative, which Mid$ would reject with an exception.
    pstrData = Mid$(pstrData, 6, Math.Max(pstrData.Length - 6, 0))

    Return strData
  End Function

  Public Sub New()
    ' Set once at construction; the write methods rely instead on the 256-byte block size noted in
    ' their comment.
    MyBase.mblnSkipTurnAroundDelay = True
  End Sub
End Class

''' <summary>
''' Description-and-source pair exposed by ErrorObj; clsMPPCFlag copies Description into LastError
''' when WriteData fails.
''' </summary>
Public Class ErrorObject
  Private m_strDescription As String
  Private m_strSource As String

  Public Property Description() As String
    Get
      Return m_strDescription
    End Get
    Set(ByVal value As String)
      m_strDescription = value
    End Set
  End Property

  Public Property Source() As String
    Get
      Return m_strSource
    End Get
    Set(ByVal value As String)
      m_strSource = value
    End Set
  End Property


  ''' <summary>
  ''' Resets both fields to empty strings rather than Nothing, so concatenating them afterwards
  ''' yields no text from a previous error.
  ''' </summary>
  Public Sub Clear()
    m_strDescription = ""
    m_strSource = ""
  End Sub
End Class
