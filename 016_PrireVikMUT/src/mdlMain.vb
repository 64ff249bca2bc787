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

        objXMLStartup.Load("startup.xml")
        mstrTitle = objXMLStartup.SelectSingleNode("/splash/title").InnerText

        mobjData = New clsData
        With mobjData.SQL
            .ServerName = objXMLStartup.SelectSingleNode("/splash/database/instance").InnerText
            .Database = objXMLStartup.SelectSingleNode("/splash/database/name").InnerText
            .DatabaseUsername = "sa"
            .DatabasePassword = objXMLStartup.SelectSingleNode("/splash/database/password").InnerText
        End With
        mobjData.Culture = "en-GB"

        Application.EnableVisualStyles()

        If New frmLogOn().ShowDialog() <> DialogResult.OK Then
            Exit Sub
        End If

        If CBool(objXMLStartup.SelectSingleNode("/splash/loglogins").InnerText) Then
            If Not mobjData.SQL.AddLoginLog(mobjData.User.UserName) Then Console.WriteLine(mobjData.CurrentError)
        End If

        If Not mobjData.User.FetchUserOptions() Then Console.WriteLine(mobjData.CurrentError)

        Application.Run(New frmMain)

    End Sub

End Module
