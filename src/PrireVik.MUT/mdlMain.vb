Imports PrireVik.MUT.Data_Services

''' <summary>
''' The program's start: reads startup.xml from the working directory, builds the one clsData on
''' the database it names, logs a user on and opens the main window.
''' </summary>
Public Module mdlMain

    Public mstrTitle As String

    Public mobjData As clsData

    Public Sub Main()

        Dim objXMLStartup As New System.Xml.XmlDocument

        ' XmlDocument.Load resolves the relative name against the current working directory, not
        ' the program's folder, and throws if the file is missing or malformed; nothing here
        ' catches that.
        objXMLStartup.Load("startup.xml")
        ' SelectSingleNode returns Nothing for an absent node, so each .InnerText read in this
        ' module throws when startup.xml lacks that element.
        mstrTitle = objXMLStartup.SelectSingleNode("/splash/title").InnerText

        mobjData = New clsData
        ' These are the same instance, name and password nodes that AttachDatabase reads, so the
        ' data layer connects to the database that is about to be attached.
        With mobjData.SQL
            .ServerName = objXMLStartup.SelectSingleNode("/splash/database/instance").InnerText
            .Database = objXMLStartup.SelectSingleNode("/splash/database/name").InnerText
            .DatabaseUsername = "sa"
            .DatabasePassword = objXMLStartup.SelectSingleNode("/splash/database/password").InnerText
        End With
        mobjData.Culture = "en-GB"

        ' Visual styles take effect only for controls created after this call, so it must come
        ' before AttachDatabase builds its splash form.
        Application.EnableVisualStyles()

        ' AttachDatabase has already shown its own error box when it returns False, so Main just
        ' ends without a window.
        If Not AttachDatabase(objXMLStartup) Then
            Exit Sub
        End If

        ' Any result other than OK, such as Cancel or closing the dialog, ends the program; after
        ' OK, Main reads mobjData.User.
        If New frmLogOn().ShowDialog() <> DialogResult.OK Then
            Exit Sub
        End If

        ' CBool accepts True/False text or a number, where nonzero is True; any other text in
        ' loglogins throws.
        If CBool(objXMLStartup.SelectSingleNode("/splash/loglogins").InnerText) Then
            ' A failed log entry or options fetch only writes CurrentError to the console; startup
            ' still goes on to the main window.
            If Not mobjData.SQL.AddLoginLog(mobjData.User.UserName) Then Console.WriteLine(mobjData.CurrentError)
        End If

        If Not mobjData.User.FetchUserOptions() Then Console.WriteLine(mobjData.CurrentError)

        ' Application.Run blocks until frmMain closes, and Main returns after that.
        Application.Run(New frmMain)

    End Sub

    ''' <summary>
    ''' Attaches the database named in startup.xml, swapping in a new .mdf/.ldf that the load-database
    ''' screen copied into the parent of the program's folder; the splash shows each step.
    ''' </summary>
    Private Function AttachDatabase(ByVal objXMLStartup As System.Xml.XmlDocument) As Boolean

        Dim objAttach As New PrireVik.Database.Attach_DB.clsAttachDB
        ' StartupPath is the program's folder and GetDirectoryName gives its parent; for example,
        ' C:\App\bin becomes C:\App, so NewMdf becomes C:\App\<mdf name>.
        Dim strNewFolder As String = IO.Path.GetDirectoryName(Application.StartupPath)
        Dim frmSplash As New Form
        Dim lblActivity As New Label

        frmSplash.Text = mstrTitle
        frmSplash.Size = New Size(400, 100)
        frmSplash.StartPosition = FormStartPosition.CenterScreen
        lblActivity.Dock = DockStyle.Fill
        frmSplash.Controls.Add(lblActivity)
        frmSplash.Show()
        ' The handler runs on this thread during InitialiseDatabase. DoEvents lets the splash
        ' repaint with each step; without it the label would only redraw after the call returns.
        AddHandler objAttach.CurrentActivity, Sub(strActivity As String)
                                                  lblActivity.Text = strActivity
                                                  Application.DoEvents()
                                              End Sub

        With objAttach
            .ServerName = objXMLStartup.SelectSingleNode("/splash/database/instance").InnerText
            .DatabaseUsername = "sa"
            .DatabasePassword = objXMLStartup.SelectSingleNode("/splash/database/password").InnerText
            .DatabaseName = objXMLStartup.SelectSingleNode("/splash/database/name").InnerText
            .MDFFilename = objXMLStartup.SelectSingleNode("/splash/database/mdf").InnerText
            .LogFile = objXMLStartup.SelectSingleNode("/splash/database/log").InnerText
            .NewMdf = IO.Path.Combine(strNewFolder, .MDFFilename)
            .NewLdf = IO.Path.Combine(strNewFolder, .LogFile)
        End With

        ' Assigning to the function name sets the return value, which the If below reads again.
        AttachDatabase = objAttach.InitialiseDatabase()
        ' The splash closes on both success and failure, before any error box appears.
        frmSplash.Close()
        If Not AttachDatabase Then
            MessageBox.Show(objAttach.ErrorMessage, mstrTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Function

End Module
