Imports System.Drawing.Printing

''' <summary>
''' Prints the plain-text report of ucReport: one line per CRLF (or LF), TabChar moves to the next
''' tab stop and text between &lt;red&gt; and &lt;/red&gt; is printed in red. Lines that do not fit
''' on a page go on to the next one.
''' </summary>
Public Class clsPrinting

#Region "Member Variables"
    Private mstrTabChar As String = Chr(9)
    Private mastrLines() As String
    Private mintLine As Integer
    Private mobjFont As Font
    Private Const TAB_WIDTH As Single = 36 'points
    Private mobjFormat As StringFormat
#End Region

#Region "Properties"
    Public Property TabChar() As String
        Get
            Return mstrTabChar
        End Get
        Set(ByVal Value As String)
            mstrTabChar = Value
        End Set
    End Property
#End Region

#Region "Functions and Routines"
    ''' <summary>
    ''' Sends strText to the printer in objSettings. Returns False and writes the reason to the
    ''' console when the job cannot be printed.
    ''' </summary>
    Public Function StartPrint(ByVal strText As String, ByVal objSettings As PrinterSettings) As Boolean
        Dim objDocument As New PrintDocument
        Try
            mastrLines = strText.Replace(vbCr & vbLf, vbLf).Replace(vbCr, vbLf).Split(CChar(vbLf))
            mintLine = 0
            mobjFont = New Font("Verdana", 10)
            mobjFormat = New StringFormat(StringFormat.GenericTypographic)
            mobjFormat.FormatFlags = mobjFormat.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
            objDocument.DocumentName = "Report"
            objDocument.PrinterSettings = objSettings
            AddHandler objDocument.PrintPage, AddressOf printPage
            objDocument.Print()
            Return True
        Catch ex As Exception
            Console.WriteLine("StartPrint " & ex.Message.ToString)
            Return False
        Finally
            objDocument.Dispose()
            If mobjFont IsNot Nothing Then mobjFont.Dispose()
            If mobjFormat IsNot Nothing Then mobjFormat.Dispose()
            mobjFont = Nothing
            mobjFormat = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lays the page out in points: the margins come in hundredths of an inch and the line height is
    ''' measured from the font as drawn.
    ''' </summary>
    Private Sub printPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        e.Graphics.PageUnit = GraphicsUnit.Point
        Dim sngLeft As Single = e.MarginBounds.Left * 0.72!
        Dim sngY As Single = e.MarginBounds.Top * 0.72!
        Dim sngHeight As Single = e.Graphics.MeasureString("Xg", mobjFont).Height

        Do While mintLine < mastrLines.Length And sngY + sngHeight <= e.MarginBounds.Bottom * 0.72!
            printLine(e.Graphics, mastrLines(mintLine), sngLeft, sngY)
            sngY += sngHeight
            mintLine += 1
        Loop
        e.HasMorePages = mintLine < mastrLines.Length
    End Sub

    ''' <summary>
    ''' Draws one line piece by piece: the markers switch the colour and each TabChar moves x to the
    ''' next tab stop from sngLeft.
    ''' </summary>
    Private Sub printLine(ByVal objGraphics As Graphics, ByVal strLine As String, ByVal sngLeft As Single, ByVal sngY As Single)
        Dim sngX As Single = sngLeft
        Dim objBrush As Brush = Brushes.Black
        Dim strPart As String
        Dim intTab As Integer
        Dim astrTabs() As String

        For Each strPart In strLine.Replace("<red>", vbNullChar & "<red>").Replace("</red>", vbNullChar & "</red>").Split(CChar(vbNullChar))
            If strPart.StartsWith("<red>") Then
                objBrush = Brushes.Red
                strPart = strPart.Substring(5)
            ElseIf strPart.StartsWith("</red>") Then
                objBrush = Brushes.Black
                strPart = strPart.Substring(6)
            End If
            astrTabs = strPart.Split(New String() {mstrTabChar}, StringSplitOptions.None)
            For intTab = 0 To astrTabs.GetUpperBound(0)
                If intTab > 0 Then
                    sngX = sngLeft + (CInt(Math.Floor((sngX - sngLeft) / TAB_WIDTH)) + 1) * TAB_WIDTH
                End If
                If astrTabs(intTab) <> "" Then
                    objGraphics.DrawString(astrTabs(intTab), mobjFont, objBrush, sngX, sngY, mobjFormat)
                    sngX += objGraphics.MeasureString(astrTabs(intTab), mobjFont, New PointF(0, 0), mobjFormat).Width
                End If
            Next intTab
        Next strPart
    End Sub
#End Region

End Class
