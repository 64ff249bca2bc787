Imports System.Windows.Forms
Imports PrireVik.MUT.Usercontrol_Base

''' <summary>
''' What the base of every screen (ucBase) does with the meter, in the program's main window: a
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

    ''' <summary>
    ''' Screens named as the program's communication-options and time-of-use screens. ucBase keeps
    ''' the first's electrical-interface controls editable where its other options are denied, and
    ''' walks the passive, active and emergency tabs (children 0, 1 and 2) by their own rights.
    ''' </summary>
    Public Class ucCommunicationOptions
        Inherits ucBase

        Public ReadOnly cmbElecInitialBaudRate As New ComboBox With {.Name = "cmbElecInitialBaudRate"}
        Public ReadOnly txtOther As New TextBox

        Public Sub New()
            Dim pnlOptions As New Panel, pnlInterfaces As New Panel
            pnlInterfaces.Controls.AddRange({cmbElecInitialBaudRate, txtOther})
            pnlOptions.Controls.Add(pnlInterfaces)
            Controls.Add(pnlOptions)
            Controls.SetChildIndex(pnlOptions, 0)
            Name = "ucCommunicationOptions"
        End Sub

        Public Sub Change()
            Dirty = True
        End Sub
    End Class

    Public Class ucTOU
        Inherits ucBase

        Public ReadOnly txtTab() As TextBox = {New TextBox, New TextBox, New TextBox}

        Public Sub New()
            Dim pnlTabs As New Panel
            For Each txtOnTab In txtTab
                Dim pnlTab As New Panel
                pnlTab.Controls.Add(txtOnTab)
                pnlTabs.Controls.Add(pnlTab)
            Next
            Controls.Add(pnlTabs)
            Controls.SetChildIndex(pnlTabs, 0)
            Name = "ucTOU"
        End Sub
    End Class

    ''' <summary>
    ''' A screen that turns Print, Save and then Revert off through the base's properties.
    ''' </summary>
    Public Class ucButtonsOff
        Inherits ucBase

        Protected Overrides Sub Startup()
            MyBase.Startup()
            SaveOverrideEnable = True
            DisableSave = True
            DisablePrint = True
        End Sub

        Public Sub Change(ByVal blnDisableRevert As Boolean)
            DisableRevert = blnDisableRevert
            Dirty = True
        End Sub
    End Class

    <Fact>
    Public Sub DisablePrintSaveAndRevertKeepTheirButtonsOff()
        Dim ucScreen As New ucButtonsOff
        Using frmHost = Host(LogOn(mobjFixture, "admin", "admin"), ucScreen)
            Assert.False(Item(ucScreen, "tsMain", "tsbPrint").Enabled)
            ucScreen.Change(False)
            Assert.Equal({True, False}, {Item(ucScreen, "tsMain", "tsbRevert").Enabled, Item(ucScreen, "tsMain", "tsbSave").Enabled})
            ucScreen.Change(True)
            Assert.False(Item(ucScreen, "tsMain", "tsbRevert").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ARightDeniedOnPartOfAScreenLocksThatPartAndTheRestStaysEditable()
        Using objMeter As New MeterFixture
            Dim objData = LogOn(mobjFixture, "admin", "admin")
            objData.User.UserOptions.CommPort = CShort(objMeter.Port)
            Dim ucComms As New ucCommunicationOptions
            Using frmHost = Host(objData, ucComms)
                Dim fnFailed = AnswerMessageBox("OK")
                Assert.True(ucComms.DoFullDownload())
                Assert.False(fnFailed())
                Dim strRights = "ALR" & objData.User.UserAccessLevelRights
                objData.Categories("Security").Attributes.Item(strRights & "_ConfigureCommsOpt").Value = "Disabled"
                objData.Categories("Security").Attributes.Item(strRights & "a_AllowEmergencyTOUConfig").Value = "Disabled"

                ucComms = New ucCommunicationOptions
                frmHost.ShowScreen(ucComms)
                Assert.Equal({True, False}, {ucComms.cmbElecInitialBaudRate.Enabled, ucComms.txtOther.Enabled})
                ucComms.Change()
                Assert.True(Item(ucComms, "tsMain", "tsbRevert").Enabled)

                Dim ucTimes As New ucTOU
                frmHost.ShowScreen(ucTimes)
                Assert.Equal({True, True, False}, ucTimes.txtTab.Select(Function(t) t.Enabled))
            End Using
        End Using
    End Sub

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
