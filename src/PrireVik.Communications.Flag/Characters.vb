' Exposes ASCII control characters as read-only one-character strings that callers can concatenate
' into or compare against transmitted text.
Option Strict On
Option Explicit On
Option Compare Binary

Public Class Characters
#Region " Private Member Variables "
	''' <summary>
	''' vbCr and vbLf are single characters with codes 13 and 10; a CR LF pair is CR followed by LF.
	''' </summary>
	Private m_strCR As String = vbCr
	Private m_strLF As String = vbLf
	Private m_strACK As String = Chr(6)
	Private m_strSTX As String = Chr(2)
	Private m_strETX As String = Chr(3)
	''' <summary>
	''' &amp;H15 is hexadecimal for 21, the ASCII negative-acknowledge code; the other codes here
	''' are decimal.
	''' </summary>
	Private m_strNAK As String = Chr(&H15)
	Private m_strSOH As String = Chr(1)
	Private m_strEOT As String = Chr(4)
#End Region

#Region " Public Properties "
	Public ReadOnly Property CR() As String
		Get
			Return m_strCR
		End Get
	End Property
	Public ReadOnly Property LF() As String
		Get
			Return m_strLF
		End Get
	End Property
	Public ReadOnly Property ACK() As String
		Get
			Return m_strACK
		End Get
	End Property
	Public ReadOnly Property STX() As String
		Get
			Return m_strSTX
		End Get
	End Property
	Public ReadOnly Property ETX() As String
		Get
			Return m_strETX
		End Get
	End Property
	Public ReadOnly Property NAK() As String
		Get
			Return m_strNAK
		End Get
	End Property
	Public ReadOnly Property SOH() As String
		Get
			Return m_strSOH
		End Get
	End Property
	Public ReadOnly Property EOT() As String
		Get
			Return m_strEOT
		End Get
	End Property
#End Region
End Class
