Imports System.IO
Imports PrireVik.MUT.User

Public Class ucLoadDatabase
    Inherits Usercontrol_Base.ucBase

#Region "Member Variables"
    Private mstrAppPath As String = ""
    Private mstrMDFFileName As String = ""
    Private mstrLDFFileName As String = ""

    Private mstrPath As String = ""
    Private mstrFile As String = ""

    Dim mstrXMLStartup As String

#End Region

#Region "Handlers"

    Protected Overrides Sub Startup()
        Me.Cursor = Cursors.WaitCursor

        RecallShown = False
        PrintShown = False
        SaveShown = False
        RevertShown = False

        'Get database and log file name
        Call GetDatabaseFileNames()

        ' Load stays disabled until a file with the configured name has been picked.
        btnLoad.Enabled = False

        dlgOpenDBFile.InitialDirectory = Path.GetPathRoot(My.Application.Info.DirectoryPath)
        dlgOpenDBFile.Filter = "mdf files (*.mdf)|*.mdf"
        ' The dialog opens with the configured MDF name already filled in.
        dlgOpenDBFile.FileName = mstrMDFFileName
        dlgOpenDBFile.FilterIndex = 1
        dlgOpenDBFile.RestoreDirectory = True

        mstrAppPath = My.Application.Info.DirectoryPath()
        ' Files are copied to the parent of the executable's folder, not the folder itself; for
        ' example "C:\Tool\bin" becomes "C:\Tool".
        mstrAppPath = Path.GetDirectoryName(mstrAppPath)

        Me.Cursor = Cursors.Default

        'Display Screen Text
        ConfigPageDisplayText(Me, pobjData.Culture)
    End Sub


    Protected Overrides Sub CloseButton()
        Me.Cursor = Cursors.WaitCursor

        MyBase.CloseButton()

        Me.Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' Initiates the user control.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub
#End Region

#Region "Functions and Routines"

    ''' <summary>
    ''' Attempt to read the xml startup file and get the database file locations.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetDatabaseFileNames()
        Dim objXMLStartup As System.Xml.XmlReader
        Dim strDummy As String = ""

        Try
            mstrXMLStartup = "startup.xml"
            ' A relative name, so the file is looked up in the current working directory.
            objXMLStartup = System.Xml.XmlReader.Create(mstrXMLStartup, Nothing)
            objXMLStartup.Read()
            ' The reader requires these elements in exactly this order with no others between
            ' them; any other layout throws, and the file names keep their initial values.
            objXMLStartup.ReadStartElement("splash")
            objXMLStartup.ReadStartElement("title")
            strDummy = objXMLStartup.ReadString()
            objXMLStartup.ReadEndElement()
            objXMLStartup.ReadStartElement("platform")
            strDummy = objXMLStartup.ReadString()
            objXMLStartup.ReadEndElement()
            objXMLStartup.ReadStartElement("delay")
            strDummy = objXMLStartup.ReadString()
            objXMLStartup.ReadEndElement()
            objXMLStartup.ReadStartElement("loglogins")
            strDummy = objXMLStartup.ReadString()
            objXMLStartup.ReadEndElement()
            objXMLStartup.ReadStartElement("database")

            objXMLStartup.ReadStartElement("name")
            strDummy = objXMLStartup.ReadString()
            objXMLStartup.ReadEndElement()
            objXMLStartup.ReadStartElement("log")
            mstrLDFFileName = objXMLStartup.ReadString()
            objXMLStartup.ReadEndElement()
            objXMLStartup.ReadStartElement("instance")
            strDummy = objXMLStartup.ReadString()
            objXMLStartup.ReadEndElement()
            objXMLStartup.ReadStartElement("password")
            strDummy = objXMLStartup.ReadString()
            objXMLStartup.ReadEndElement()
            objXMLStartup.ReadStartElement("mdf")
            mstrMDFFileName = objXMLStartup.ReadString()
            objXMLStartup.ReadEndElement()

            objXMLStartup.Close()

        Catch ex As Exception
            ' A read failure is written to the console and shown to the user.
            Console.WriteLine("GetDatabaseFileNames: " & ex.Message)
            RaiseShowMessage(ConfigDisplayText("ucLoadDatabase", pstrCulture, "msgnostartup", "Failed to Read the Database File Names From the Startup File"))
        Finally
            If objXMLStartup IsNot Nothing Then objXMLStartup.Close()
            objXMLStartup = Nothing
            strDummy = ""
        End Try

    End Sub

    Private Function CopyFile() As Boolean
        Try
            'Copy Database file
            If File.Exists(Path.Combine(mstrPath, mstrFile)) Then
                ' The log file is expected beside the MDF picked in the dialog under its configured
                ' name. Both copies overwrite existing files and always take the configured names.
                If File.Exists(Path.Combine(mstrPath, mstrLDFFileName)) Then
                    'Copy database
                    File.Copy(Path.Combine(mstrPath, mstrFile), Path.Combine(mstrAppPath, mstrMDFFileName), True)
                    'Copy log file
                    File.Copy(Path.Combine(mstrPath, mstrLDFFileName), _
                                Path.Combine(mstrAppPath, mstrLDFFileName), True)
                Else
                    'Raise error message
                    RaiseShowMessage(ConfigDisplayText("ucLoadDatabase", pstrCulture, "msgnoldf", "Failed to Locate the LDF Log File. Please Ensure the MDF and LDF Files Are Located In the Same Directory"))
                    Return False
                End If
            Else
                'Raise error message
                RaiseShowMessage(ConfigDisplayText("ucLoadDatabase", pstrCulture, "msgnomdf", "Failed to Locate the MDF Database File. Please Retry."))
                Return False
            End If

            Return True
        Catch ex As Exception
            ' A failed copy, which may leave the MDF copied and the LDF not, is shown to the user.
            Console.WriteLine("CopyFile: " & ex.Message)
            RaiseShowMessage(ConfigDisplayText("ucLoadDatabase", pstrCulture, "msgcopyfailed", "Failed to Copy the Database Files. Please Retry."))
            Return False
        End Try

    End Function
#End Region

#Region "Event Handlers"
    Private Sub btnOpenFileDialog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenFileDialog.Click
        If dlgOpenDBFile.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            txtFilePathName.Text = dlgOpenDBFile.FileName

            'Track path and file for copy
            mstrPath = Path.GetDirectoryName(txtFilePathName.Text)
            mstrFile = Path.GetFileName(txtFilePathName.Text)

            ' Load is enabled only when the selected name matches the configured MDF name in any
            ' letter case; the copy takes the name the startup file expects.
            If String.Equals(mstrFile, mstrMDFFileName, StringComparison.OrdinalIgnoreCase) Then
                btnLoad.Enabled = True
            Else
                RaiseShowMessage(ConfigDisplayText("ucLoadDatabase", pstrCulture, "msgwrongfile", "Wrong Database File Selected. Please Reselect"))
                btnLoad.Enabled = False
            End If

        End If
    End Sub

    Private Sub btnLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoad.Click
        If CopyFile() Then
            ' Disabled after a successful copy, so the copy can only run again after another file
            ' is picked.
            btnLoad.Enabled = False
            RaiseShowMessage(ConfigDisplayText("ucLoadDatabase", pstrCulture, "msgcomplete", "Database Files Moved. Please Restart Application For Changes To Take Effect."))
        End If
    End Sub

    Private Sub ucLoadDatabase_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ConfigPageDisplayText(Me, pobjData.Culture)
    End Sub

#End Region
End Class
