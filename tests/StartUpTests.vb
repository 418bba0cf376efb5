''' <summary>
''' Start-up and the licence agreement.
''' </summary>
Public Class StartUpTests

    ''' <summary>
    ''' The program runs twice on one UI thread and one data file, because OnUi resets the data file
    ''' only once; the acceptance written by the first run is what the second run reads.
    ''' </summary>
    <Fact>
    Public Sub FirstStartAsksForTheAgreementAndContinueRecordsIt()
        OnUi(Sub()
                 RunProgram(Sub()
                                Dim eula = TelvoTra.My.MyProject.Forms.Reg_EULA
                                Assert.True(WaitFor(Function() eula.Visible))
                                ' Continue stays disabled until the acknowledgement box is
                                ' checked, and checking it enables the button at once, without any
                                ' message pumping.
                                Assert.False(eula.BTN_Continue.Enabled)
                                eula.CB_Acknowledge.Checked = True
                                Assert.True(eula.BTN_Continue.Enabled)
                                eula.BTN_Continue.PerformClick()
                                ' Waiting for Start to be open and Reg_EULA to be gone means the
                                ' data file is read only after Continue has finished.
                                Assert.True(WaitFor(Function() OpenForm("Start") IsNot Nothing AndAlso OpenForm("Reg_EULA") Is Nothing))
                                Assert.Equal("True", Scalar("SELECT IsEULAok From Startup Where ConfigName = 'OpenMode'"))
                                ' Acceptance must also have set HostCPU to something other than
                                ' "Undefined".
                                Assert.NotEqual("Undefined", Scalar("SELECT HostCPU From Startup Where ConfigName = 'OpenMode'"))
                                OpenForm("Start").Close()
                            End Sub)
                 ' RunProgram returns only after its message loop has ended, so closing Start must
                 ' leave no window behind.
                 Assert.Empty(Application.OpenForms)
                 ' Accepted on this processor: the next start goes straight to Start.
                 RunProgram(Sub()
                                Assert.True(WaitFor(Function() OpenForm("Start") IsNot Nothing))
                                Assert.True(WaitFor(Function() OpenForm("Reg_EULA") Is Nothing))
                                OpenForm("Start").Close()
                            End Sub)
             End Sub)
    End Sub

    <Fact>
    Public Sub CancelEndsTheProgramWithoutRecordingAcceptance()
        OnUi(Sub()
                 RunProgram(Sub()
                                Dim eula = TelvoTra.My.MyProject.Forms.Reg_EULA
                                Assert.True(WaitFor(Function() eula.Visible))
                                ' Cancel must close every window so that Run returns; otherwise
                                ' the 60-second watchdog ends the program instead.
                                eula.BTN_Cancel.PerformClick()
                            End Sub)
                 Assert.Empty(Application.OpenForms)
                 Assert.Equal("False", Scalar("SELECT IsEULAok From Startup Where ConfigName = 'OpenMode'"))
             End Sub)
    End Sub

    <Fact>
    Public Sub AMissingDataFileGivesTheDatabaseErrorAndCloses()
        OnUi(Sub()
                 File.Delete(DataFile)
                 ' The steps only pump messages for two seconds. Answering's timer closes the
                 ' database error box, and the program must then end by itself.
                 Dim shown = Answering(Sub() RunProgram(Sub() WaitFor(Function() False, 2)))
                 Assert.Contains(shown, Function(m) m.Contains("backend database"))
                 Assert.Empty(Application.OpenForms)
             End Sub)
    End Sub

End Class
