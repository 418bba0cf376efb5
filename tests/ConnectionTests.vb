''' <summary>
''' Connection Settings, opened from Start's Utilities menu or by an export waiting for a
''' connection.
''' </summary>
Public Class ConnectionTests

    ''' <summary>
    ''' Drives the Connection Settings window through its buttons and checks the messages collected
    ''' by Answering, the saved settings and whether Save is enabled. OpenSettings shows Start,
    ''' clicks FSM_ConSettings and waits until ConSettings is visible. The last test instead reaches
    ''' the window by pressing Export before any connection has been tested. A test connection goes
    ''' through the QBFC stub, whose OpenConnection throws unless QBFC_COMPANY_FILE names an
    ''' existing file.
    ''' </summary>
    Private Function OpenSettings() As TelvoTra.ConSettings
        Dim start = TelvoTra.My.MyProject.Forms.Start
        start.Show()
        start.FSM_ConSettings.PerformClick()
        Dim settings = TelvoTra.My.MyProject.Forms.ConSettings
        Assert.True(WaitFor(Function() settings.Visible))
        Return settings
    End Function

    <Fact>
    Public Sub TestConnectionSavesTheSettingsAndEnablesSave()
        OnUi(Sub()
                 Dim settings = OpenSettings()
                 ' Before any successful test, the button reads Save Settings and stays disabled.
                 Assert.Equal("Save Settings", settings.BTN_Save.Text)
                 Assert.False(settings.BTN_Save.Enabled)
                 settings.TB_ConnName.Text = "Test link"
                 settings.DDL_Implementation.SelectedIndex = 6
                 Dim shown = Answering(Sub() settings.BTN_TestConn.PerformClick())
                 Assert.Contains(shown, Function(m) m.Contains("Connection OK!"))
                 ' A passing test stores its results before Save is pressed: index 6 gives
                 ' QBImplementation and QBVersionIndex 6 and QBRelease CA.
                 Dim saved = TelvoTra.My.MySettings.Default
                 Assert.True(saved.QBConOK)
                 Assert.Equal("Test link", saved.QBAppName)
                 Assert.Equal("CA", saved.QBRelease)
                 Assert.Equal(6, saved.QBImplementation)
                 Assert.Equal(6, saved.QBVersionIndex)
                 Assert.True(settings.BTN_Save.Enabled)
                 ' A missing name is refused and the window stays open to try again.
                 settings.TB_ConnName.Text = ""
                 shown = Answering(Sub() settings.BTN_Save.PerformClick())
                 Assert.Contains(shown, Function(m) m.Contains("specify a connection name"))
                 Assert.NotNull(OpenForm("ConSettings"))
                 ' Once a name is given again, the same press closes the window.
                 settings.TB_ConnName.Text = "Test link"
                 settings.BTN_Save.PerformClick()
                 Assert.True(WaitFor(Function() OpenForm("ConSettings") Is Nothing))
             End Sub)
    End Sub

    <Fact>
    Public Sub AFailedConnectionOrMissingChoiceKeepsSaveDisabled()
        OnUi(Sub()
                 ' With the variable cleared, the stub's OpenConnection throws as if QuickBooks
                 ' were not running.
                 Environment.SetEnvironmentVariable("QBFC_COMPANY_FILE", Nothing)
                 Dim settings = OpenSettings()
                 settings.DDL_Implementation.SelectedIndex = 5
                 Dim shown = Answering(Sub() settings.BTN_TestConn.PerformClick())
                 Assert.Contains(shown, Function(m) m.Contains("prevented IxbeBex from connecting"))
                 Assert.False(TelvoTra.My.MySettings.Default.QBConOK)
                 Assert.False(settings.BTN_Save.Enabled)

                 ' A missing name and a missing version (index -1) are each refused by Test
                 ' Connection with its own message, and Save stays disabled.
                 settings.TB_ConnName.Text = ""
                 shown = Answering(Sub() settings.BTN_TestConn.PerformClick())
                 Assert.Contains(shown, Function(m) m.Contains("specify a connection name"))
                 settings.TB_ConnName.Text = "Test link"
                 settings.DDL_Implementation.SelectedIndex = -1
                 shown = Answering(Sub() settings.BTN_TestConn.PerformClick())
                 Assert.Contains(shown, Function(m) m.Contains("specify the version of QuickBooks"))
                 Assert.False(settings.BTN_Save.Enabled)
             End Sub)
    End Sub

    <Fact>
    Public Sub ExportBeforeAnyConnectionTestAsksForOneAndContinueResumesIt()
        OnUi(Sub()
                 Dim start = TelvoTra.My.MyProject.Forms.Start
                 start.Show()
                 start.DDL_Target.SelectedItem = "Classes"
                 ' An export with no tested connection asks for one and opens ConSettings with
                 ' Save relabelled Continue.
                 Dim shown = Answering(Sub() start.BTN_Export.PerformClick())
                 Assert.Contains(shown, Function(m) m.Contains("setup and test your connection"))
                 Dim settings = TelvoTra.My.MyProject.Forms.ConSettings
                 Assert.True(WaitFor(Function() settings.Visible))
                 Assert.Equal("Continue", settings.BTN_Save.Text)
                 settings.TB_ConnName.Text = "Test link"
                 settings.DDL_Implementation.SelectedIndex = 5
                 Answering(Sub() settings.BTN_TestConn.PerformClick())
                 ' Continue resumes the waiting export, so RecView1 opens and ExportResults holds
                 ' rows. The collected messages form the failure text if RecView1 never opens.
                 shown = Answering(Sub()
                                       settings.BTN_Save.PerformClick()
                                       WaitFor(Function() OpenForm("RecView1") IsNot Nothing)
                                   End Sub)
                 Assert.True(OpenForm("RecView1") IsNot Nothing, String.Join(" | ", shown))
                 Assert.NotEqual(0L, CLng(Scalar("SELECT Count(*) From ExportResults")))
             End Sub)
    End Sub

End Class
