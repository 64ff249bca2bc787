Imports System.Windows.Forms
Imports PrireVik.MUT.Usercontrol_Base

''' <summary>
''' What the base of every screen (012 ucBase) does with the meter, in the program's main window: a
''' full download and a recall reach the program, which interrogates the meter stand-in, and the
''' meter's access-right words (METERALR&lt;n&gt;) lock what the user's meter access level may not change.
''' The seed meter grants access level 1 everything and access level 2 no maximum-demand configuration.
''' </summary>
<Collection("SQL")>
Public Class ScreenBaseTests

    Private ReadOnly mobjFixture As SqlServerFixture

    Public Sub New(ByVal objFixture As SqlServerFixture)
        mobjFixture = objFixture
    End Sub

    ''' <summary>
    ''' A screen named as the program's maximum-demand screen, which ucBase locks by the right
    ''' ALR&lt;n&gt;_ConfigureMaxDemand: the controls in its first child.
    ''' </summary>
    Public Class ucMaxDemand
        Inherits ucBase

        Public ReadOnly txtMDPeriod As New TextBox

        Public Sub New()
            Dim pnlMaxDemand As New Panel
            pnlMaxDemand.Controls.Add(txtMDPeriod)
            Controls.Add(pnlMaxDemand)
            Controls.SetChildIndex(pnlMaxDemand, 0)
            Name = "ucMaxDemand"
        End Sub
    End Class

    <Fact>
    Public Sub AFullDownloadInterrogatesTheMeterWhoseAccessRightsLockTheScreen()
        AddUser(LogOn(mobjFixture, "admin", "admin"), "mu_lock", "pw", 3, 2)
        For Each objCase In {New With {.User = "mu_lock", .Password = "pw", .FlagPassword = "ABCD123", .Editable = False},
                             New With {.User = "admin", .Password = "admin", .FlagPassword = "ABCD1234", .Editable = True}}
            Using objMeter As New MeterFixture
                Dim objData = LogOn(mobjFixture, objCase.User, objCase.Password)
                objData.User.UserOptions.CommPort = CShort(objMeter.Port)
                objData.User.UserOptions.FlagPassword = objCase.FlagPassword
                Dim ucScreen As New ucMaxDemand
                Using frmHost = Host(objData, ucScreen)
                    Assert.True(ucScreen.txtMDPeriod.Enabled)
                    Dim fnFailed = AnswerMessageBox("OK")
                    Assert.True(ucScreen.DoFullDownload())
                    Assert.False(fnFailed())
                    Assert.Equal("SxM4x0x.B01", objData.Meter.MeterSignOn)
                    Assert.Empty(frmHost.Controls.Find("ucMaxDemand", True))

                    ucScreen = New ucMaxDemand
                    frmHost.ShowScreen(ucScreen)
                    Assert.Equal(objCase.Editable, ucScreen.txtMDPeriod.Enabled)

                    Dim intLogged = objMeter.Text.Length
                    AnswerMessageBox("Yes")
                    Item(ucScreen, "tsMain", "tsbRecall").PerformClick()
                    Assert.True(objMeter.Text.Length > intLogged)
                End Using
            End Using
        Next
        LogOn(mobjFixture, "admin", "admin").SQL.DeleteUser("mu_lock")
    End Sub

End Class
