' One test a job, through the form as the program joins it, then the branches the jobs rest on.
Public Class FormTests

    <Fact> Public Sub StartShowsTheUpdateFormWithLinkAndFlashDisabled()
        Dim app As New My.MyApplication()
        Dim base As Type = GetType(ApplicationServices.WindowsFormsApplicationBase)
        ' OnCreateMainForm and MainForm are protected members of the application base, so
        ' reflection is used to build the main form the way the application framework would,
        ' without starting a message loop.
        base.GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Dim form As FirmwareUpdateForm = base.GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app)
        form.Show()
        Assert.Equal("Firmware Update for Contoso Model  8013", form.txtModel.Text)
        Assert.Equal("Revised 08-03-2021", form.txtRev.Text)
        Assert.False(form.cmdLink.Enabled Or form.cmdLdFlash.Enabled Or form.cmdReboot.Enabled)
        ' Setting the server box's text stands in for typing an address; the assertion below needs
        ' the form to enable Create Link on that change alone.
        form.combSrvrs.Text = "192.168.0.254"
        Assert.True(form.cmdLink.Enabled)
        form.Dispose()
    End Sub

    <Theory>
    <InlineData(1, "FindServers:  1 server found")>
    <InlineData(2, "FindServers:  2 servers found")>
    <InlineData(0, "")>
    Public Sub FindServerListsTheUnitsAndPreselectsOnlyOne(ByVal count As Integer, ByVal found As String)
        Dim units As New List(Of String)
        For i As Integer = 1 To count
            units.Add(Unit(ShippedIdn).Replace("192.168.0.254", "10.0.0." & i))
        Next
        Dim form As FirmwareUpdateForm = Start(units.ToArray())
        form.cmdFindSrvrs.PerformClick()
        Assert.Equal(count, form.combSrvrs.Items.Count)
        ' Only a single unit found is preselected in the box; with two, the text stays empty until
        ' the user chooses.
        Assert.Equal(IIf(count = 1, "10.0.0.1", ""), form.combSrvrs.Text)
        ' The second address comes from findVXIserver at index 1, which returns the address at
        ' that position.
        If count = 2 Then Assert.Equal("10.0.0.2", form.combSrvrs.Items(1))
        Assert.StartsWith(found, form.txtResults.Text)
        ' The error text counts only while the box is visible, so leftover hidden text cannot pass
        ' the zero-unit row.
        Assert.Equal(IIf(count = 0, "No Servers found", ""), IIf(form.txtError.Visible, form.txtError.Text, ""))
        form.Dispose()
    End Sub

    <Fact> Public Sub LinkRefusesAnEmptyOrWrongServerName()
        Dim form As FirmwareUpdateForm = Start()
        ' The text passes through "x" so the box reaches empty by a real change rather than by its
        ' starting state.
        form.combSrvrs.Text = "x"
        form.combSrvrs.Text = ""
        form.cmdLink.PerformClick()
        Assert.Equal("No server selected - Select server and Retry", form.txtError.Text)
        form.combSrvrs.Text = "10.0.0.9"
        Answer("OK")
        form.cmdLink.PerformClick()
        Assert.Equal({"Wrong IP address to start update process"}, Answered)
        Assert.Equal("", form.txtResults.Text)
        form.Dispose()
    End Sub

    <Fact> Public Sub LinkReadsTheShippedUnitAndAsksForTheUpdate()
        Dim form As FirmwareUpdateForm = Linked()
        ' The date is the shipped IDN's last field with the dots dropped: "Ver 17.05.02" gives
        ' 170502.
        Assert.Equal("Current firmware dated  170502 needs updating.", form.txtResults.Lines(0))
        Assert.True(form.cmdLdFlash.Enabled)
        Assert.Equal({"Bench 3 calibrator", "Mac Address = 00:0B:3C:12:34:67"}, form.txtSvrResp.Lines)
        Assert.Equal("1234567", form.SNstring)
        ' Lockstate 1 records that the unit was listed as locked, while the unit itself is now
        ' unlocked by the link step.
        Assert.Equal(1, form.Lockstate)
        Assert.False(VXI11lib.Units(0).Current.Locked)
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Each row changes one field of the shipped IDN: the maker, the board revision, a five-digit
    ''' serial, or a firmware date equal to or newer than the release. Only the equal date leaves
    ''' flashing possible.
    ''' </summary>
    <Theory>
    <InlineData("XYZ SyviRa,8013,1234567,01.12,01.03,Ver 17.05.02", "ALERT-Unit is not a Contoso product", False)>
    <InlineData("ICS SyviRa,8013,1234567,01.12,00.03,Ver 17.05.02", "Board revision 00.xx may be damaged by this update.  Consult factory", False)>
    <InlineData("ICS SyviRa,8013,12345,01.12,01.03,Ver 17.05.02", "Missing a valid serial number.  Unable to update this unit", False)>
    <InlineData("ICS SyviRa,8013,1234567,01.12,01.03,Ver 18.06.18", "Current firmware dated  180618 is the same as the new revision date.", True)>
    <InlineData("ICS SyviRa,8013,1234567,01.12,01.03,Ver 19.01.05", "Current firmware is newer than this revision date.", False)>
    Public Sub LinkEndsAsTheCodeSaysOnAUnitItNeedNotOrMayNotUpdate(ByVal idn As String, ByVal said As String, ByVal flash As Boolean)
        Dim form As FirmwareUpdateForm = Linked({Unit(idn)})
        Assert.Contains(said, form.txtResults.Lines)
        Assert.Equal(flash, form.cmdLdFlash.Enabled)
        form.Dispose()
    End Sub

    <Fact> Public Sub PrgmFlashUpdatesTheUnitAndVerifiesIt()
        Dim form As FirmwareUpdateForm = Linked()
        ' The two answers go to the two message boxes in the order the flash step shows them.
        Answer("OK", "Yes")
        form.cmdLdFlash.PerformClick()
        Assert.Equal({"The unit has been reprogrammed and ", "the IDN string has been updated and verified.", "You may now exit this program."}, form.txtResults.Lines)
        Dim unit As VXI11lib.Settings = VXI11lib.Units(0).Current
        ' Only the fourth field changed, from 01.12 to 01.15, because DIAG:REV rewrites field
        ' index 3 of the comma-split IDN.
        Assert.Equal("ICS SyviRa,8013,1234567,01.15,01.03,Ver 17.05.02", unit.Idn)
        Assert.Equal("Bench 3 calibrator", unit.CalIdn)
        Assert.Equal("00:0B:3C:12:34:67", unit.Mac)
        ' Str puts a leading space before a positive number, so the date is compared in that form.
        Assert.Equal(Str(Today.ToOADate()), unit.CalDate)
        Assert.True(unit.Locked)
        Assert.Equal(10, VXI11lib.Units(0).Flash.Count) 'three images and seven web files
        form.Dispose()
    End Sub

    <Fact> Public Sub PrgmFlashStopsOnCancelOrAMissingImage()
        Dim form As FirmwareUpdateForm = Linked()
        Answer("Cancel")
        form.cmdLdFlash.PerformClick()
        Assert.Empty(VXI11lib.Units(0).Flash)
        ' The folder holds only the boot image and becomes the working folder, since Store reads
        ' each file relative to it. The second image then fails with I/O error 17, after the boot
        ' image has been stored under sector key -1.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        File.Copy("M8013ABoot.bin", Path.Combine(folder, "M8013ABoot.bin"))
        ChDir(folder)
        Answer("OK")
        form.cmdLdFlash.PerformClick()
        Assert.Equal("Program space 0 Program Error 17.  M8013BRelr15.bin file missing or not found", form.txtError.Text)
        Assert.Equal(0, form.UpdateState)
        Assert.Equal({"-1"}, VXI11lib.Units(0).Flash.Keys)
        form.Dispose()
        Directory.Delete(folder, True)
    End Sub

    <Fact> Public Sub WriteRevisionStopsWhenTheUnitRefusesTheRevision()
        ' This swaps the trailing locked flag from 1 to 0; "|1" occurs nowhere else in the line.
        Dim form As FirmwareUpdateForm = Linked({Unit(ShippedIdn).Replace("|1", "|0")}) 'unlocked at link
        VXI11lib.Units(0).Current.Locked = True 'then locked at the unit
        ' device_write returns 11 because the unit is locked and DIAG:REV is one of the commands
        ' it refuses while locked.
        form.WriteRevision()
        Assert.Equal("device Write Error 11 CmdStr$= DIAG:REV 01.15", form.txtError.Text)
        Assert.Equal(1, form.UpdateState)
        form.Dispose()
    End Sub

    <Fact> Public Sub ExitRelocksTheUnitSavesAndDropsTheLinks()
        Dim form As FirmwareUpdateForm = Linked()
        Call VXI11lib.commit_config() 'the unit keeps the unlock, as a reboot during the update makes it
        Assert.False(VXI11lib.Units(0).Kept.Locked)
        ' With a udlink open the handler stops at LinkDisplay, an Object that nothing sets, short of
        ' End, which would end the test run.
        Call VXI11lib.create_link("inst0", 0, 0, 0, form.udlink)
        ' The assertions after the throw check what the handler did before failing: it relocked
        ' and saved the unit and cleared udlink.
        Assert.Throws(Of NullReferenceException)(Sub() form.cmdExit.PerformClick())
        Assert.True(VXI11lib.Units(0).Kept.Locked)
        Assert.Equal(0, form.udlink)
        form.Dispose()
    End Sub

    <Fact> Public Sub SetDefRestoresTheListedSettingsAndExitOnlyWarns()
        Dim form As FirmwareUpdateForm = Linked()
        Assert.False(VXI11lib.Units(0).Current.Locked)
        ' SetDef restores the listed settings, whose lock flag is 1, so the unit reads locked
        ' again.
        form.SetDef()
        Assert.Equal("Device sucesfuly reset to factory settings", form.txtResults.Text)
        Assert.True(VXI11lib.Units(0).Current.Locked)
        form.cmdExit.PerformClick()
        Assert.Equal("UUT Configuration changed.  Press REBOOT to save changes", form.txtResults.Lines(0))
        Assert.Equal(2, form.ConfigChangedFlag)
        form.Dispose()
    End Sub

    <Fact> Public Sub KeepAliveQueriesTheOpenLinkWhenNothingWasSent()
        Dim form As FirmwareUpdateForm = Linked()
        form.MsgSentFlg = 0
        ' The value -1 is only a marker, so any code the tick writes shows up. Once
        ' disconnectEth488 clears every link, the same query returns invalid link 4.
        form.ErrorCode = -1
        Raise(form.Timer2, "OnTick")
        Assert.Equal(0, form.ErrorCode)
        Call VXI11lib.disconnectEth488() 'the unit drops the link
        Raise(form.Timer2, "OnTick")
        Assert.Equal(4, form.ErrorCode)
        form.Dispose()
    End Sub

    <Fact> Public Sub HelpAndADoubleClickOpenTheHelpFile()
        Dim form As FirmwareUpdateForm = Start()
        Dim before As Integer = Process.GetProcessesByName("xchm").Length
        form.cmdHelp.PerformClick()
        Raise(form, "OnDoubleClick")
        Dim viewers() As Process = Process.GetProcessesByName("xchm")
        Assert.Equal(before + 2, viewers.Length)
        For Each viewer As Process In viewers
            viewer.Kill()
        Next
        form.Dispose()
    End Sub

End Class
