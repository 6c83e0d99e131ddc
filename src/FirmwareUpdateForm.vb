' Drives a firmware update of a networked instrument over VXI-11 through the VXI11lib calls, using
' a fixed sequence of button actions. Find Servers fills the server list, Link opens a link to the
' unit, reads its IDN, serial number, MAC address and firmware version, and decides whether
' Program Flash should be enabled. Program Flash then writes the flash images, optionally reloads
' the HTML pages, reboots, relinks, writes back the revision, serial number, MAC address and any
' user IDN, reboots again, and checks the result. Every step shares the form-level fields budlink,
' ErrorCode, Instring, UpdateState and MsgSentFlg. Tout is the only path for text commands, and
' Timer2 keeps the link alive between them.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Friend Class FirmwareUpdateForm
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Shared buffer for the command text handed to Tout, so a failing write can show which command
	''' was sent.
	''' </summary>
	Dim CmdStr As String
	Const winPictureBox As Int32 = 2016002
	Const winCommandButton As Int32 = 2007557
	''' <summary>
	''' Holds 100 spaces, set in Load. It is copied into string arguments before library calls that
	''' fill them, such as the server name and the Tout reply.
	''' </summary>
	Dim SPACE100S As String
	''' <summary>
	''' Receives the link id from create_link. Linknum is for the server link and LinknumI is for
	''' the instrument interface link; only LinknumI is copied into budlink.
	''' </summary>
	Public Linknum As Integer
	Public LinknumI As Integer

	Dim server As String
	''' <summary>
	''' A non-zero value means a usable instrument link is open. Relink callers test it to decide
	''' whether a retry is needed, and cmdExit and Relink destroy it before zeroing it.
	''' </summary>
	Public budlink As Integer 'base data link
	Public udlink As Integer 'data link

	Public NewLine As Object
	Public CurRev As String
	Public Instring As String
	''' <summary>
	''' Set to 1 by SetDef after a factory reload, to 2 after Exit has warned once, and back to 0
	''' after a successful reboot.
	''' </summary>
	Public ConfigChangedFlag As Object
	Public RevisionChangedFlag As Object
	''' <summary>
	''' Set to 1 after any bus traffic. Timer2 then skips one keep-alive poll and clears it again.
	''' </summary>
	Public MsgSentFlg As Object
	''' <summary>
	''' Shared status from the latest library call or Tout. Callers must read it straight after the
	''' call, because the next call or a Timer2 tick overwrites it.
	''' </summary>
	Public ErrorCode As Short
	Public OldIDN As String
	Public NewIDN As String
	Dim HTMLFiles(10) As String
	Dim HFileCnt As Short
    ''' <summary>
    ''' Progress marker: 0 before linking, 1 once a unit is identified in Link, 2 after flash (and
    ''' HTML) loading, 3 after WriteRevision succeeds. cmdLdFlash checks it to decide whether to go
    ''' on.
    ''' </summary>
    Public UpdateState As Short
    Public SNstring As String
    Public macaddr As String
    Public userIDN As String
    ''' <summary>
    ''' Set to 1 when the unit's CAL:IDN? reply was a custom string, so WriteRevision restores
    ''' userIDN and the displays show it in place of the factory IDN.
    ''' </summary>
    Public userIDNFlg As Object
    ''' <summary>
    ''' Calibration lock state read during Link. When it is 1, WriteRevision unlocks and relocks the
    ''' unit, and Exit relocks and saves.
    ''' </summary>
    Public Lockstate As Short
    Public FlashCnt As Integer
	
	''' <summary>
	''' Finds VXI-11 servers and lists them in the combo box. It auto-selects an entry only when
	''' exactly one server is found.
	''' </summary>
	Private Sub cmdFindSrvrs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFindSrvrs.Click
		Dim count As Object
		Dim ACount As Short

		txtError.Visible = False 'startup error box
		txtError.Refresh()
		txtSvrResp.Text = "" 'initial device response box
		txtSvrResp.Refresh()

		txtResults.Text = "FindServers: Wait while looking for VXI-11 Interfaces" 'message - results window
		txtResults.Refresh()
		
		' Resets the output buffer to 100 spaces so the returned server name lands in a buffer of
		' known length.
		server = SPACE100S
        ' Index 0 returns the number of servers found (-1 on error) and also fills server with the
        ' first name. Higher indexes are used below to fetch the remaining names.
        ACount = VXI11lib.findVXIserver(0, server)
		If ACount = -1 Then 'Find Server error if unsuccesful
			txtError.Text = "Find Server Error" & Str(ACount) & " - Retry"
			txtError.Visible = True
			Beep()
		ElseIf ACount = 0 Then 'no servers found
			txtError.Text = "No Servers found"
			txtError.Visible = True
			Beep()
		Else
            'If no error and controllers found add them to the combo box
			combSrvrs.Items.Clear() 'clear combo box
			' Each pass inserts the name already in server, then fetches the next one. The last
			' pass exits before fetching, so with ACount = 3 the fetches are indexes 1 and 2 and
			' three items are inserted.
			For count = 1 To ACount Step 1
                combSrvrs.Items.Insert(count - 1, server)
				If count = ACount Then
					If ACount = 1 Then
						txtResults.Text = "FindServers: " & Str(ACount) & " server found"
                        combSrvrs.Text = Compatibility.VB6.GetItemString(combSrvrs, 0)
					Else
						txtResults.Text = "FindServers: " & Str(ACount) & " servers found"
					End If
                    txtResults.Text = txtResults.Text & NewLine & "Select a server and press Create Link"
					Exit For
				End If
                ' A fetch error is reported, but the loop continues and inserts whatever is still
                ' in server.
                ErrorCode = VXI11lib.findVXIserver(count, server)
				If ErrorCode = -1 Then
					txtError.Text = "Find Server Fetch Error" & Str(ErrorCode) & " - Call Morgan"
					txtError.Visible = True
					Beep()
				End If
            Next count
        End If
		cmdLink.Enabled = True
	End Sub
	
	''' <summary>
	''' Runs the whole update: confirm, flash, optional HTML reload, reboot, find and relink, write
	''' the revision data, reboot again, find and relink, then check the IDN and MAC address against
	''' the values saved earlier.
	''' </summary>
	Private Sub cmdLdFlash_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdLdFlash.Click
		Dim Respond As Object
		Dim RspndVal As Short
		Dim unitMac As String

		Respond = MsgBox("This process will replace all 8013 program files.  Any interruption or power failure during the process may damage your unit", MsgBoxStyle.OkCancel, "WARNING!")
		If Respond = MsgBoxResult.Cancel Then Exit Sub
		
		txtResults.Text = "Warning - Do not Exit this program until told to do so"
		txtResults.Refresh()
		Beep()

        ' LdFlash sets UpdateState to 2 only when all three flash images load, so any earlier
        ' failure leaves it at 0 and the sub stops at the check below.
        UpdateState = 0
		' Call State machine to load into the UUT
        Call LdFlash()
		If UpdateState <> 2 Then
			Exit Sub
		Else
            RspndVal = MsgBox("Reload standard HTML pages required for Raw Socket. This will overwrite any custom HTML pages.  Reload now?", MsgBoxStyle.YesNo, "Load HTML Pages")
            If RspndVal = MsgBoxResult.Yes Then
                Call LoadHtmlPages()
            End If
		End If

        ' Commits the configuration and reboots the unit. On success it also drops the links and
        ' clears the server selection, which is why the code below has to find and relink.
        Call cmdReboot_Click(cmdReboot, New System.EventArgs())
        txtResults.Text = "Flash Loaded - Rebooting now"
        txtResults.Text = txtResults.Text + NewLine + "Waiting for unit to reboot"
        txtResults.Refresh()

        ' Busy-waits 10 seconds so the unit can restart before the first search.
        Call Tdelay(10)

        Dim FindCnt As Short
        FindCnt = 1
        ' Up to 10 searches. FindSrvrs fills the combo text only when exactly one server answers,
        ' so a non-empty text means a single unit was found. After 10 failures FindCnt is 11.
        Do
            Call FindSrvrs()
            If (ErrorCode = 0 And combSrvrs.Text <> "") Then
                Exit Do
            End If
            FindCnt = FindCnt + 1
            If FindCnt > 10 Then
                Exit Do
            End If
        Loop

        Call Tdelay(2)

        ' When no single server is found, the combo text is forced to the fixed default address
        ' that Relink accepts, and relinking is tried anyway.
        If FindCnt > 10 Then
            txtResults.Text = txtResults.Text + NewLine + "Unable to Find the UUT" + Str(FindCnt)
            combSrvrs.Text = "192.168.0.254"
            txtResults.Text = txtResults.Text + NewLine + "Trying default address"
            txtResults.Refresh()
        Else
            txtResults.Text = txtResults.Text + NewLine + "Server found - relinking"
            txtResults.Refresh()
        End If

        Dim linkcnt As Short
        linkcnt = 1
        ' Up to 5 relink attempts, half a second apart. Success is a non-zero budlink, and on the
        ' fifth failure linkcnt is 6 and the sub returns.
        Do
            Call Relink()
            If budlink <> 0 Then
                Exit Do
            End If
            Call Tdelay(0.5)
            linkcnt = linkcnt + 1
            If linkcnt > 5 Then
                txtResults.Text = txtResults.Text + NewLine + "Unable to relink with the UUT" + Str(linkcnt)
                Exit Sub
            End If
        Loop

        txtResults.Text = txtResults.Text + NewLine + "UUT relinked - Updating revisions" + Str(linkcnt)
        txtResults.Refresh()

        Call Tdelay(1)

        ' Writes the revision, serial number, MAC address, user IDN and calibration date. It sets
        ' UpdateState to 3 only when the verification read succeeds.
        Call WriteRevision()

		' The second reboot and relink use only 7 search attempts. They then verify the saved
		' results against NewIDN and macaddr.
		If UpdateState = 3 Then
			Call cmdReboot_Click(cmdReboot, New System.EventArgs())
			txtResults.Text = "Revision updated - Rebooting now"
			txtResults.Text = txtResults.Text + NewLine + "Waiting for unit to reboot"
            txtResults.Refresh()
            Call Tdelay(10)

            FindCnt = 1
            Do
                Call FindSrvrs()
                If (ErrorCode = 0 And combSrvrs.Text <> "") Then
                    Exit Do
                End If
                FindCnt = FindCnt + 1
                If FindCnt > 7 Then
                    Exit Do
                End If
            Loop

            Call Tdelay(2)

            If FindCnt > 7 Then
                txtResults.Text = txtResults.Text + NewLine + "Unable to Find the UUT" + Str(FindCnt)
                combSrvrs.Text = "192.168.0.254"
                txtResults.Text = txtResults.Text + NewLine + "Trying default address"
                txtResults.Refresh()
            Else
                txtResults.Text = txtResults.Text + NewLine + "Server found - relinking"
                txtResults.Refresh()
            End If

            linkcnt = 1
            Do
                Call Relink()
                If budlink <> 0 Then
                    Exit Do
                End If
                Call Tdelay(0.5)
                linkcnt = linkcnt + 1
                If linkcnt > 5 Then
                    txtResults.Text = txtResults.Text + NewLine + "Unable to relink with the UUT" + Str(linkcnt)
                    Exit Sub
                End If
            Loop

            txtResults.Text = txtResults.Text + NewLine + "UUT relinked - Checking IDN msg" + Str(linkcnt)
            txtResults.Refresh()

            Call Tdelay(1)

            ' The IDN read after the reboot must equal NewIDN as read back before the reboot,
            ' which confirms the saved settings survived the restart.
            CmdStr = "DIAG:IDN?"
            Call Tout(budlink, CmdStr)
            If ErrorCode = 0 Then
                If Instring <> NewIDN Then
                    txtError.Text = "IDN String not correct"
                    txtError.Visible = True
                    Beep()
                    txtResults.Text = "NewIDN$ = " & NewIDN
                    txtResults.Text = txtResults.Text + NewLine + "Instring$= " + Instring
                    Exit Sub
                Else
                    If userIDNFlg = 1 Then
                        txtSvrResp.Text = userIDN
                    Else
                        txtSvrResp.Text = Instring
                    End If
                End If

                ' Fills unitMac with spaces first, the same way macaddr was prepared during Link,
                ' so the two strings can be compared directly.
                unitMac = "           "
                ErrorCode = VXI11lib.mac_address(0, unitMac)
                If unitMac <> macaddr Then
                    txtError.Text = "MAC Address not correct"
                    txtError.Visible = True
                    Beep()
                    txtResults.Text = "macaddr$ = " & macaddr
                    txtResults.Text = txtResults.Text + NewLine + "Instring$= " + Instring
                    Exit Sub
                Else
                    txtSvrResp.Text = txtSvrResp.Text + NewLine + "Mac Address = " + macaddr
                    txtSvrResp.Refresh()
                End If

                txtResults.Text = "The unit has been reprogrammed and " + NewLine + "the IDN string has been updated and verified."
                txtResults.Text = txtResults.Text + NewLine + "You may now exit this program."
                userIDNFlg = 0
            End If
		End If
		
	End Sub

    ''' <summary>
    ''' Opens a link to the selected server and then to its instrument interface. While UpdateState
    ''' is 0 it identifies the unit, unlocks calibration, saves the user IDN, MAC address and serial
    ''' number, and compares the firmware version with the built-in revision.
    ''' </summary>
    Private Sub cmdLink_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdLink.Click

        Dim NR1, NR1str As Object
        Dim SNstr As String
        Dim count1, Len1, temp, strlen As Object
        Dim Response As Object
        Dim VerDt As String
        Dim LinkDisplay As Object

        txtError.Visible = False 'startup error box
        txtSvrResp.Text = "" 'initial device response box

        Dim inst As String

        ' Tears down any existing links and the connection first, so repeated presses start from a
        ' clean state.
        If udlink <> 0 Then
            Call VXI11lib.destroy_link(udlink)
            LinkDisplay.Visible = False
            udlink = 0
        End If
        If budlink <> 0 Then
            Call VXI11lib.destroy_link(budlink)
            budlink = 0
        End If
        Call VXI11lib.disconnectEth488()

        ' Only the fixed default address is accepted. Any other non-empty entry shows the LAN
        ' Reset message and stops.
        server = combSrvrs.Text

        If server = "" Then
            txtError.Text = "No server selected - Select server and Retry"
            txtError.Visible = True
            Beep()
            Exit Sub
        ElseIf server <> "192.168.0.254" Then
            Response = MsgBox("Use LAN Reset button to reset IP adress to 192.168.0.254 before starting this update", MsgBoxStyle.ApplicationModal, "Wrong IP address to start update process")
            Beep()
            Exit Sub
        End If

        ' This first link goes to the server itself. Its interface name is then queried to find
        ' the instrument interface that carries all later commands.
        ErrorCode = VXI11lib.create_link(server, 0, 0, 0, Linknum)
        If ErrorCode <> 0 Then
            txtError.Text = "Create interface link error" & Str(ErrorCode) & " - Retry"
            txtError.Visible = True
            Beep()
            Exit Sub
        End If

        lblLinkErr.Visible = False

        txtResults.Text = "Link created to " & server

        ' A ten-space buffer for interface_name to fill.
        inst = "          "
        ErrorCode = VXI11lib.interface_name(0, inst)
        If ErrorCode <> 0 Then
            txtError.Text = "Interface name query error" & Str(ErrorCode) & " - Retry"
            txtError.Visible = True
            Beep()
            Exit Sub
        End If

        ' InStr returns a position, so any non-zero value (the name contains "inst") counts as
        ' True.
        If InStr(inst, "inst") Then
            Dim lock_timeout, client_id As Short
            lock_timeout = 0
            client_id = 0
            ErrorCode = VXI11lib.create_link(inst, lock_timeout, client_id, 0, LinknumI)
            If ErrorCode <> 0 Then
                txtError.Text = "Create link to inst0 error" & Str(ErrorCode) & " - Retry"
                txtError.Visible = True
                Beep()
                Exit Sub
            End If

            txtResults.Text = "Link created to inst0"
            MsgSentFlg = 1
            ' All later commands go through budlink, the interface link, not Linknum.
            budlink = LinknumI

            CmdStr = "DIAG:IDN?" 'assume its a model number
            Call Tout(budlink, CmdStr)
            If ErrorCode = 0 Then 'bus is there with UUT in initial state
                ' Parses only on the first identification: state 0, an IDN different from the
                ' saved one, and one containing the fixed vendor substring. Setting state 1 stops
                ' a second Link press from parsing again.
                If (UpdateState = 0 And Instring <> OldIDN And InStr(Instring, "SyviRa")) Then               'yes
                    UpdateState = 1
                    ' Save queried IDN information for later use
                    OldIDN = Instring

                    ' The IDN must begin with the fixed vendor prefix. A locked unit is unlocked
                    ' here and Lockstate remembers that it must be relocked later.
                    If InStr(OldIDN, "ICS") = 1 Then
                        CmdStr = "CAL:LOCK?"
                        Call Tout(budlink, CmdStr)
                        Lockstate = Val(Instring)
                        If Lockstate = 1 Then
                            CmdStr = "CAL:LOCK 0"
                            Call Tout(budlink, CmdStr)
                        End If
                    Else
                        txtResults.Text = txtResults.Text + NewLine + "ALERT-Unit is not a Contoso product"
                        txtResults.Text = txtResults.Text + NewLine + "IDN =" + OldIDN
                        Exit Sub
                    End If

                    ' If flag is set then there is a user stored IDN to restore
                    CmdStr = "CAL:IDN?"
                    ' A reply beginning with "Manufacturer" is taken to mean no custom IDN is
                    ' stored. Any other reply is kept in userIDN so WriteRevision can restore it
                    ' after the update.
                    Call Tout(budlink, CmdStr)
                    If InStr(Instring, "Manufacturer") = 1 Then               'yes
                        userIDNFlg = 0
                        txtSvrResp.Text = OldIDN
                    Else
                        userIDNFlg = 1
                        userIDN = Instring
                        ' display IDN string in the resp area
                        txtSvrResp.Text = userIDN
                    End If

                    ' The MAC address is read now because WriteRevision writes it back after
                    ' flashing; the update is refused if it cannot be read.
                    If InStr(OldIDN, "8013") Then               'yes
                        ' Save mac address to later write to flash
                        macaddr = "           "
                        ErrorCode = VXI11lib.mac_address(0, macaddr)

                        If ErrorCode <> 0 Then
                            txtError.Text = "Device MAC address read Error" & Str(ErrorCode)
                            txtError.Visible = True
                            Beep()
                            txtResults.Text = "Unable to update unit without a MAC Address"
                            Exit Sub
                        Else
                            txtSvrResp.Text = txtSvrResp.Text + NewLine + "Mac Address = " + macaddr
                            txtSvrResp.Refresh()
                        End If

                        ' parse existing IDN message 
                        Instring = OldIDN
                        Dim i, j, k As Object
                        ' Each pass removes the first comma-separated field. On pass 3 the comma
                        ' ends the third field, and the 7 characters before it become the serial
                        ' number; if that comma sits before position 8, fewer than 7 characters
                        ' exist and the update stops. After 4 passes only the fifth field onward
                        ' remains.
                        For i = 1 To 4
                            k = Len(Instring)
                            j = InStr(Instring, ",")
                            If i = 3 Then
                                If j >= 8 Then
                                    SNstring = Mid(Instring, j - 7, 7)
                                    SNstring = LTrim(SNstring)
                                Else
                                    txtResults.Text = "Missing a valid serial number.  Unable to update this unit"
                                    Beep()
                                    Exit Sub
                                End If
                            End If
                            If j <> 0 Then
                                Instring = Mid(Instring, j + 1, k - j + 1)
                            End If
                        Next i

                        SNstr = Instring
                        ' The text after the fourth field is checked for a board revision starting
                        ' "00." before the version is parsed.
                        If InStr(SNstr, "00.") Then
                            txtResults.Text = "Board revision 00.xx may be damaged by this update.  Consult factory"
                            Beep()
                            Exit Sub
                        End If

                        ' Takes the text after "Ver" with leading spaces removed. The Mid length
                        ' may run past the end, and Mid simply clips it.
                        strlen = Len(Instring)
                        temp = InStr(Instring, "Ver")
                        Instring = LTrim(Mid(Instring, temp + 3, strlen - 1))
                        ' Joins up to three dot-separated parts and keeps only 2 characters of the
                        ' last. For example "12.34.56" becomes "12", then "1234", then "123456",
                        ' and Val gives 123456.
                        If InStr(Instring, ".") Then
                            VerDt = ""
                            For i = 1 To 3
                                count1 = InStr(Instring, ".")
                                Len1 = Len(Instring)
                                If count1 <> 0 Then
                                    VerDt = VerDt & VB.Left(Instring, count1 - 1)
                                    Instring = Mid(Instring, count1 + 1, Len1 - count1 + 1)
                                Else
                                    VerDt = VerDt & VB.Left(Instring, 2)
                                End If
                            Next i
                        Else
                            VerDt = Instring
                        End If

                        ' The joined digits are compared as a number with the hard-coded revision
                        ' value below.
                        NR1 = Val(VerDt)

                        NR1str = Val("180618") 'current firmware revision date

                        ' A smaller value from the unit means an update is needed. Program Flash
                        ' is enabled in both the older and equal cases; only a newer unit leaves
                        ' it disabled.
                        If NR1str > NR1 Then 'Update Firmware Do it
                            txtResults.Text = "Current firmware dated " & Str(NR1) & " needs updating."
                            txtResults.Text = txtResults.Text + NewLine + "New firmware revision date is " + "180618" + "."
                            txtResults.Text = txtResults.Text + NewLine + "Please verify that this is the correct unit to be updated."
                            txtResults.Text = txtResults.Text + NewLine + "Next press the Program Flash Button to update this unit."

                            cmdLdFlash.Enabled = True
                        ElseIf NR1str = NR1 Then
                            ' Reports that the unit already has the same revision, but the Program
                            ' Flash button is still enabled below.
                            txtResults.Text = "Current firmware dated " & Str(NR1) & " is the same as the new revision date."
                            txtResults.Text = txtResults.Text + NewLine + "The current firmware does not need updating."
                            txtResults.Text = txtResults.Text + NewLine + "Press Exit to end this program."

                            cmdLdFlash.Enabled = True

                        Else
                            txtResults.Text = "Current firmware is newer than this revision date."
                            txtResults.Text = txtResults.Text + NewLine + "Press Exit to end this program."

                        End If

                    Else
                        ' The IDN did not contain the model number, so nothing was read or saved
                        ' and the user must relink to a different server.
                        Beep()
                        txtResults.Text = "Alert!  Linked server is not an" & Str(8013)
                        txtResults.Text = txtResults.Text + NewLine + "Relink to another server or Exit this program."
                        Beep()
                    End If 'Ends model number selection
                End If

            End If
        Else
            txtResults.Text = "Alert!  Interface name not inst0"
            Beep()

        End If

    End Sub

	''' <summary>
	''' Commits the configuration before rebooting. It only reboots if the commit succeeds, and
	''' after the reboot it resets the link state so a fresh find and link are needed.
	''' </summary>
	Private Sub cmdReboot_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdReboot.Click
        txtError.Visible = False 'clear error msg window
        ' Saves the unit's configuration before the reboot; a failure here means the reboot is
        ' never attempted.
        ErrorCode = VXI11lib.commit_config()
        If ErrorCode <> 0 Then
            txtError.Text = "Device failed to save changes, Error" & Str(ErrorCode)
            txtError.Visible = True
            Beep()
        Else
            txtResults.Text = "Changes saved"
            txtResults.Refresh()

            ErrorCode = VXI11lib.reboot()
            If ErrorCode <> 0 Then
                txtError.Text = "Device failed to reboot, Error" & Str(ErrorCode)
                txtError.Visible = True
                Beep()
            Else
                txtResults.Text = "Changes saved"
                txtResults.Text = txtResults.Text + NewLine + "Rebooting the unit now. Wait for the RDY LED to come back on"
                txtResults.Text = txtResults.Text + NewLine + "Find and relink to the unit to complete the update process"
                txtResults.Text = txtResults.Text + NewLine + "DO NOT EXIT THIS PROGRAM UNTIL TOLD TO DO SO"
                txtResults.Refresh()
                ' The links are gone after the reboot, so the connection is dropped and both link
                ' ids are zeroed. This makes Relink and Exit skip destroy_link.
                VXI11lib.disconnectEth488()
                ConfigChangedFlag = 0 'reset flag to 0 after saving changes
                cmdLink.Enabled = False
                cmdLdFlash.Enabled = False
                cmdReboot.Enabled = False
                cmdExit.Enabled = True
                ' Clearing the text raises TextChanged, whose handler turns cmdLink back on
                ' whenever the text was not already empty.
                combSrvrs.Text = ""
                udlink = 0
                budlink = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any change to the server text, whether typed or set in code, makes Link available again.
    ''' </summary>
    Private Sub combSrvrs_TextChanged(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles combSrvrs.TextChanged
		cmdLink.Enabled = True
	End Sub
	
	''' <summary>
	''' Double-clicking the form opens the same help file as the Help button, tied to this window's
	''' handle.
	''' </summary>
	Private Sub FirmwareUpdateForm_DoubleClick(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles Me.DoubleClick
		Dim helpint As Integer
		Dim hwnd As Integer
        Dim helpCommand As Object
		
		hwnd = Handle.ToInt32
		helpint = HtmlHelp(hwnd, "VXI-11_AUpdate_Help.chm", helpCommand, 0)
	End Sub
	
	''' <summary>
	''' Blocks for delaytime seconds by polling Timer, which counts seconds since midnight. Adding
	''' 86400 and taking Mod 86400 handles midnight: start 86399.5 and now 0.3 give 0.8 seconds
	''' elapsed.
	''' </summary>
	Private Sub Tdelay(ByRef delaytime As Object)
		Dim start As Object
		
		start = Microsoft.VisualBasic.Timer
        ' The UI does not repaint during the wait, which is why callers call Refresh before
        ' waiting.
        Do While (Microsoft.VisualBasic.Timer - start + 86400) Mod 86400 < delaytime
        Loop
    End Sub

	''' <summary>
	''' Two-step exit. If a factory reset is unsaved, the first press only warns and sets the flag
	''' to 2, so the next press exits. Otherwise it relocks calibration when the unit was locked,
	''' saves, closes links and ends the application.
	''' </summary>
	Private Sub cmdExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExit.Click
        Dim LinkDisplay As Object

        If ConfigChangedFlag = 1 Then
			Beep()
            txtResults.Text = "UUT Configuration changed.  Press REBOOT to save changes"
            txtResults.Text = txtResults.Text + NewLine + "Press EXIT again to exit without saving changes"
            txtResults.Refresh()
			ConfigChangedFlag = 2
            Exit Sub
        End If

        txtError.Visible = False 'device response box clear

        ' Puts the calibration lock back the way Link found it and saves the state on the unit.
        If Lockstate = 1 Then
            CmdStr = "CAL:LOCK 1"
            Call Tout(budlink, CmdStr)
            CmdStr = "*SAV 0"
            Call Tout(budlink, CmdStr)
        End If

        If udlink <> 0 Then
            Call VXI11lib.destroy_link(udlink)
            udlink = 0
            LinkDisplay.Visible = False
        End If
        If budlink <> 0 Then
            Call VXI11lib.destroy_link(budlink)
            budlink = 0
        End If

        ' End stops the whole application immediately after the connection is dropped.
        Call VXI11lib.disconnectEth488()
        End
    End Sub
	
	''' <summary>
	''' Opens the compiled help file for this form through HtmlHelp, using the window handle as the
	''' owner.
	''' </summary>
	Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click
		Dim helpint As Integer
		Dim helpCommand As Object
		Dim hwnd As Integer ' form id is integer
		
		hwnd = Handle.ToInt32
		helpint = HtmlHelp(hwnd, "VXI-11_AUpdate_Help.chm", helpCommand, 0)
	End Sub
	
	''' <summary>
	''' Sets up shared state that the other methods rely on: the HTML file list, the space buffer,
	''' the line separator and the starting button states. Only Exit is enabled until a server is
	''' chosen.
	''' </summary>
	Private Sub FirmwareUpdateForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Load
		Dim revision As String
        revision = "Revised 08-03-2021"

        HTMLFiles(0) = "404.html"
        HTMLFiles(1) = "501.html"
        HTMLFiles(2) = "index.html"
        HTMLFiles(3) = "config.html"
        HTMLFiles(4) = "confirm.html"
        HTMLFiles(5) = "reboot.html"
        HTMLFiles(6) = "ICS-Logo.gif"
        ' HFileCnt counts the entries LoadHtmlPages joins (indexes 0 to 6). The array has room for
        ' 11.
        HFileCnt = 7

        OldIDN = ""
        SNstring = ""
        cmdLink.Enabled = False
        cmdLdFlash.Enabled = False
        cmdReboot.Enabled = False
        cmdExit.Enabled = True
        lblLinkErr.Visible = False

		' Must be set before any Tout or server search, since both copy this buffer into their
		' output strings.
		SPACE100S = Space(100)
		NewLine = vbCrLf
		' Str(8013) gives " 8013" with a leading space.
		txtModel.Text = "Firmware Update for Contoso Model " & Str(8013)
        txtRev.Text = revision

		txtError.Text = "" 'blank the error window
		txtResults.Text = ""

        UpdateState = 0
		txtResults.Enabled = True
		txtError.Enabled = False
	End Sub
	
	''' <summary>
	''' Keep-alive. If no message went out since the last tick, it touches the link (a lock and
	''' unlock on udlink, otherwise a bus status query on budlink). It then clears the flag so the
	''' next quiet interval triggers again.
	''' </summary>
	Private Sub Timer2_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer2.Tick
        Dim Event_Type As Integer
        ' Traffic from Tout, Relink or FindSrvrs sets the flag, so an active link skips a poll.
        If MsgSentFlg = 0 Then
            If udlink Then
                ErrorCode = VXI11lib.device_lock(udlink, 1, 3000)
                If ErrorCode = 0 Then ErrorCode = VXI11lib.device_unlock(udlink)
            ElseIf budlink <> 0 Then
                ErrorCode = VXI11lib.queryBusStatus(budlink, 1, Event_Type)
            End If
        End If
        MsgSentFlg = 0
    End Sub

    ''' <summary>
    ''' Sends a command with a trailing line feed on the given link. If the command contains "?", it
    ''' reads the reply into Instring, trims it and cuts it at the first line feed. The outcome is
    ''' reported through ErrorCode.
    ''' </summary>
    Private Sub Tout(ByRef link As Integer, ByRef Outstring As String)
        Dim sendStr As String

        txtError.Visible = False 'startup error box

        sendStr = Outstring & Chr(10)
        ErrorCode = VXI11lib.device_write(link, 8, sendStr)
        If ErrorCode <> 0 Then
            txtError.Text = "device Write Error" & Str(ErrorCode) & " CmdStr$= " & Outstring
            txtError.Visible = True
            Beep()
        Else
            txtError.Visible = False
            MsgSentFlg = 1

            ' Only queries produce a reply, and a "?" anywhere in the command is treated as a
            ' query.
            If InStr(Outstring, "?") Then
                Dim waitms As Short
                waitms = 10
                ' The reply buffer is reset to 100 spaces, and lenval passes that length to
                ' device_read.
                Instring = SPACE100S
                Dim lenval As Integer
                lenval = Len(Instring)
                ErrorCode = VXI11lib.device_read(link, 128, Instring, lenval, Str(waitms))
                If ErrorCode <> 0 Then
                    txtError.Text = "Device Read Error" & Str(ErrorCode) & " CmdStr$= " & Outstring
                    txtError.Visible = True
                    Beep()
                    Exit Sub
                End If
                MsgSentFlg = 1

                ' Removes trailing buffer padding, then anything from the first line feed on, so a
                ' reply "ABC" & Chr(10) & padding becomes "ABC".
                Instring = RTrim(Instring)
                Dim temp As Short
                temp = InStr(Instring, Chr(10))
                If temp Then
                    Instring = VB.Left(Instring, temp - 1)
                End If
            End If
        End If
    End Sub
	
	''' <summary>
	''' Writes the boot image, then the factory code image, then a blank user image, in that order.
	''' It stops at the first failure and sets UpdateState to 2 only after all three succeed.
	''' </summary>
	Private Sub LdFlash()

		' Load bootblk first
        txtResults.Text = "Programming Boot Sector"
        txtResults.Refresh()

        ' The first argument of flash_file picks the target area: -1 for the boot sector, 100 for
        ' program space 0 and 101 for program space 1, as the error texts show.
        ErrorCode = VXI11lib.flash_file(-1, "M8013ABoot.bin")
        If ErrorCode <> 0 Then
            txtError.Text = "Boot Block Program Error" & Str(ErrorCode) & " File missing or not found"
            txtError.Visible = True
            Beep()
            Exit Sub
        Else
            txtResults.Text = "Programming Factory Code Sector with revision 01.15"
            txtResults.Refresh()

            ErrorCode = VXI11lib.flash_file(100, "M8013BRelr15.bin")
            If ErrorCode <> 0 Then
                txtError.Text = "Program space 0 Program Error" & Str(ErrorCode) & ".  M8013BRelr15.bin file missing or not found"
                txtError.Visible = True ' this creates an error message box
                Beep()
                Exit Sub
            End If

            txtResults.Text = "Clearing User Program Sector."
            txtResults.Refresh()

            ErrorCode = VXI11lib.flash_file(101, "M8065Blank.bin")
            If ErrorCode <> 0 Then
                txtError.Text = "Program space 1 Program Error" & Str(ErrorCode)
                txtError.Visible = True ' this creates an error message box
                Beep()
                Exit Sub
            End If

            txtResults.Text = txtResults.Text + NewLine + "UUT firmware sucessfully updated."
            txtResults.Refresh()
            Call Tdelay(1)

            ' Signals cmdLdFlash that it may continue with the HTML reload and reboot.
            UpdateState = 2
        End If

    End Sub
	
	''' <summary>
	''' Builds the new revision from OldIDN and writes it with the serial number and saved MAC
	''' address. It then reads back the new IDN into NewIDN, restores any user IDN, writes the
	''' calibration date, restores the lock and saves. UpdateState becomes 3 only if the read-back
	''' succeeds.
	''' </summary>
	Public Sub WriteRevision()
		'Looks at old IDN and  generates a new IDN
		Dim indexnum As Object
		Dim newstr As String


        ' Unlocks again because the reboot may have restored the locked state saved on the unit.
        If Lockstate = 1 Then
            CmdStr = "CAL:LOCK 0"
            Call Tout(budlink, CmdStr)
        End If
		
		' Takes the two characters before the first dot in OldIDN plus the dot, then adds "15". If
		' that text is "01." the new revision is "01.15".
		indexnum = InStr(OldIDN, ".")
		newstr = Mid(OldIDN, indexnum - 2, 3) & "15"

        CmdStr = "DIAG:REV " & newstr
        Call Tout(budlink, CmdStr)
        If ErrorCode <> 0 Then Exit Sub

        CmdStr = "DIAG:SN " & SNstring
        Call Tout(budlink, CmdStr)
        If ErrorCode <> 0 Then Exit Sub

        ' Mode 1 writes the MAC address saved during Link back to the unit; mode 0 is used
        ' elsewhere to read it.
        ErrorCode = VXI11lib.mac_address(1, macaddr)

		If ErrorCode <> 0 Then
			txtError.Text = "Device MAC address write Error" & Str(ErrorCode)
			txtError.Visible = True
			Beep()
			Exit Sub
		Else
			If ErrorCode = 0 Then
                CmdStr = "*SAV 0"
                Call Tout(budlink, CmdStr)

				CmdStr = "DIAG:IDN?" 'read new idn for verification
                Call Tout(budlink, CmdStr)
                If ErrorCode = 0 Then

                    ' NewIDN is kept for comparison after the next reboot in cmdLdFlash.
                    NewIDN = Instring
                    If userIDNFlg = 1 Then
                        txtSvrResp.Text = userIDN
                    Else
                        txtSvrResp.Text = Instring
                    End If
                    txtSvrResp.Refresh()

                    RevisionChangedFlag = 1
                    txtResults.Text = txtResults.Text + NewLine + "The IDN message has been updated"
                    txtResults.Refresh()

                    ' The user IDN is restored only after the factory IDN has been read, so NewIDN
                    ' always holds the factory form.
                    If userIDNFlg = 1 Then
                        CmdStr = "CAL:IDN " & userIDN 'restore user IDN if there is one
                        Call Tout(budlink, CmdStr)
                        CmdStr = "*SAV 0"
                        Call Tout(budlink, CmdStr)
                        Call Tdelay(0.3)
                    End If

                    ' Write cal date
                    CmdStr = "CAL:DATE " & Str(Today.ToOADate())
                    ' The date is sent as the OLE Automation day number of today.
                    Call Tout(budlink, CmdStr)
                    Call Tdelay(0.3)

                    ' Restor instrument original state before saving UUT TO flash
                    If Lockstate = 1 Then
                        CmdStr = "CAL:LOCK 1" 'lock it if it was locked
                        Call Tout(budlink, CmdStr)
                    End If

                    ' Save UUT config state
                    CmdStr = "*SAV 0" 'save the changes
                    Call Tout(budlink, CmdStr)
                    Call Tdelay(0.3)

                    ' Tells cmdLdFlash to do the second reboot and the final verification.
                    UpdateState = 3

                End If
            End If
            ' Counts this sequence as traffic so the next Timer2 tick skips its poll.
            MsgSentFlg = 1
        End If
    End Sub

    ''' <summary>
    ''' Reloads the unit's factory settings and sets ConfigChangedFlag to 1, so Exit warns before
    ''' closing without a reboot.
    ''' </summary>
    Public Sub SetDef()
        'Set defaults and save to flash

        txtError.Visible = False 'clear device respone box for msg
        ErrorCode = VXI11lib.reload_factory()
        If ErrorCode <> 0 Then
            txtError.Text = "Device failed to restore factory settings, Error" & Str(ErrorCode)
            txtError.Visible = True
            Beep()
        Else
            txtResults.Text = "Device sucesfuly reset to factory settings"
            ConfigChangedFlag = 1
        End If

    End Sub

    ''' <summary>
    ''' Joins the HTML file names into one colon-separated string ending in a null character and
    ''' sends it to flash_websvc. It sets UpdateState to 2 on success.
    ''' </summary>
    Public Sub LoadHtmlPages()
		' Load webpages after firmware sucessfully loaded
        Dim count As Object
		Dim Flash As String
		
		txtResults.Text = "UUT Firmware sucessfully programmed - starting HTML file load."
		txtResults.Refresh()
        Call Tdelay(1)

        txtResults.Text = "Loading factory HTML pages into flash."
        txtResults.Refresh()

        Flash = ""
        ' Appends each name, then a colon, but exits right after the name at index HFileCnt - 1,
        ' so with 7 files the string is names 0 to 6 with six colons and no trailing colon.
        For count = 0 To HFileCnt
            Flash = Flash & HTMLFiles(count)
            If count = HFileCnt - 1 Then
                Exit For
            End If
            Flash = Flash & ":"
        Next count

        ' add null at the end of the total
        Flash = Flash & vbNullChar

		' On failure UpdateState keeps the 2 set by LdFlash, so cmdLdFlash still goes on to
		' reboot.
		ErrorCode = VXI11lib.flash_websvc(Flash)
        If ErrorCode <> 0 Then
            txtResults.Text = ""
            txtError.Text = "Webservice flash save error" & Str(ErrorCode) & " - Retry."
            txtError.Visible = True
            Beep()
            cmdReboot.Enabled = False
        Else
			txtResults.Text = "Factory HTML pages sucessfully loaded into flash."
			txtResults.Refresh()
			Call Tdelay(1)
			UpdateState = 2
		End If
	End Sub
	
	''' <summary>
	''' Rebuilds the links after a reboot with the same steps as Link but without identifying the
	''' unit. Callers judge success by a non-zero budlink, since every early exit leaves it at 0.
	''' </summary>
	Public Sub Relink()
		Dim Respond As Object
		Dim lock_timeout, client_id As Short
		Dim linkServer As String
        Dim inst As String
        Dim LinkDisplay As Object

		txtError.Visible = False 'device response box clear
		txtSvrResp.Text = ""

        ' Any old links are destroyed and budlink zeroed before relinking, so a failed attempt
        ' always leaves budlink at 0.
        If udlink <> 0 Then

            Call VXI11lib.destroy_link(udlink)
			LinkDisplay.Visible = False
            udlink = 0
		End If
        If budlink <> 0 Then
            Call VXI11lib.destroy_link(budlink)
            budlink = 0
		End If

        ' Short pauses before and after the disconnect give the connection time to close before a
        ' new link is made.
        Call Tdelay(0.5)

		Call VXI11lib.disconnectEth488()
		Call Tdelay(0.5)
		
		' Uses the text left by FindSrvrs or the forced default address. Only that fixed address
		' is accepted.
		linkServer = combSrvrs.Text

        If linkServer = "" Then
            txtError.Text = "No server IP in combSrvrs.text"
            txtError.Visible = True
            Beep()
            Exit Sub
        ElseIf linkServer <> "192.168.0.254" Then
            Respond = MsgBox("Use LAN Reset button to reset IP adress to 192.168.0.254 before starting this update", MsgBoxStyle.ApplicationModal, "Wrong IP address to start update process")
            Beep()
            Exit Sub
        End If
	
		' Like Link, a server link is made first and its interface name is queried to reach the
		' instrument interface.
		ErrorCode = VXI11lib.create_link(linkServer, 0, 0, 0, Linknum)
		If ErrorCode <> 0 Then
            txtError.Text = "Create interface link error" & Str(ErrorCode) & " - Retry"
            txtError.Visible = True
            Beep()
            Exit Sub
		End If
			
		lblLinkErr.Visible = False
		
        inst = "          "
		ErrorCode = VXI11lib.interface_name(0, inst)
		If ErrorCode <> 0 Then
            txtError.Text = "Interface name query error" & Str(ErrorCode) & " - Retry"
            txtError.Visible = True
            Beep()
            Exit Sub
		End If
		
		' Only an interface name containing "inst" produces a budlink; otherwise budlink stays 0
		' and the caller retries.
		If InStr(inst, "inst") Then
            'Create link to inst0
            lock_timeout = 0
            client_id = 0
            ErrorCode = VXI11lib.create_link(inst, lock_timeout, client_id, 0, LinknumI)
            If ErrorCode <> 0 Then
                txtError.Text = "Create link to inst0 error" & Str(ErrorCode) & " - Retry"
                txtError.Visible = True
                Beep()
                Exit Sub
            End If
            txtResults.Text = txtResults.Text + NewLine + "Link created to inst0"
			MsgSentFlg = 1
			budlink = LinknumI
        End If
    End Sub

    ''' <summary>
    ''' Same search as the Find Servers button, but it clears the list and text first and writes no
    ''' result text. The combo text ends up non-empty only when exactly one server is found, which
    ''' the retry loops in cmdLdFlash use as their success test.
    ''' </summary>
    Public Sub FindSrvrs()
        Dim count As Object
        Dim ACount As Short

        txtError.Visible = False 'startup error box
        txtError.Refresh()
        txtSvrResp.Text = "" 'initial device response box
        txtSvrResp.Refresh()
        ' Clearing first makes sure an empty text after the call means no single server was found,
        ' not a stale entry.
        combSrvrs.Text = ""
        combSrvrs.Items.Clear()

        server = SPACE100S
        ' Index 0 returns the server count and the first name; the fetch loop below follows the
        ' same order as in cmdFindSrvrs_Click.
        ACount = VXI11lib.findVXIserver(0, server)
        If ACount = -1 Then 'Find Server error if unsuccesful
            txtError.Text = "Find Server Error" & Str(ACount) & " - Retry"
            txtError.Visible = True
            Beep()
        ElseIf ACount = 0 Then 'no servers found
            txtError.Text = "No Servers found"
            txtError.Visible = True
            Beep()
        Else
            'If no error and controllers found add them to the combo box

            For count = 1 To ACount Step 1

                ' Inserts the current name before fetching the next, and the last pass exits
                ' before fetching.
                combSrvrs.Items.Insert(count - 1, server)
                If (count = ACount) Then
                    ' Only a single result is selected automatically; several results leave the
                    ' text empty.
                    If ACount = 1 Then combSrvrs.Text = Compatibility.VB6.GetItemString(combSrvrs, 0)
                    Exit For
                End If
                ErrorCode = VXI11lib.findVXIserver(count, server)
                If (ErrorCode = -1) Then
                    txtError.Text = "Find Server Fetch Error" & Str(ErrorCode) & " - Call Morgan"
                    txtError.Visible = True
                    Beep()
                End If
            Next count
        End If

        ' Counts the search as traffic so Timer2 skips its next keep-alive poll.
        MsgSentFlg = 1

    End Sub

End Class
