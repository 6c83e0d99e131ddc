' Stand-in for the maker's VXI-11 library (a Windows DLL, not to be had here) and for the units
' on the LAN behind it. It makes no network traffic: the units are the lines of VXI11units.txt
' beside the program, read once a run, and every answer is worked out from the unit's state.
' Error codes are those of the VXI-11 protocol.
Friend Module VXI11lib

    ' A unit's settings: what it was listed with, what it keeps over a reboot, what it holds now.
    Friend Structure Settings
        Public Idn, CalIdn, Mac, CalDate As String
        Public Locked As Boolean
    End Structure

    Friend Class Unit
        Public Address, Inst As String
        Public Listed, Kept, Current As Settings
        Public Flash As New Dictionary(Of String, Byte())

        ' One line of the units file: address|interface name|DIAG:IDN?|CAL:IDN?|MAC address|locked (1 or 0)
        Public Sub New(ByVal line As String)
            Dim f() As String = line.Split("|"c)
            Address = f(0)
            Inst = f(1)
            Listed.Idn = f(2)
            Listed.CalIdn = f(3)
            Listed.Mac = f(4)
            Listed.Locked = (f(5) = "1")
            Kept = Listed
            Current = Listed
        End Sub
    End Class

    Friend Units As List(Of Unit)
    Private Connected As Unit
    Private Links As New List(Of Integer)
    Private LastLink As Integer
    Private Reply As String

    Private Function LAN() As List(Of Unit)
        If Units Is Nothing Then
            Units = New List(Of Unit)
            For Each line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VXI11units.txt"))
                If line.Trim() <> "" And Not line.StartsWith("#") Then Units.Add(New Unit(line))
            Next
        End If
        Return Units
    End Function

    ' Index 0 returns the number of units and the first address; index n the address at n.
    Public Function findVXIserver(ByVal index As Integer, ByRef name As String) As Integer
        If index = 0 And LAN().Count = 0 Then Return 0
        If index >= LAN().Count Then Return -1
        name = Units(index).Address
        If index = 0 Then Return Units.Count
        Return 0
    End Function

    ' A listed address connects to its unit; the connected unit's interface name gives a device link.
    Public Function create_link(ByVal name As String, ByVal lock_timeout As Integer, ByVal client_id As Integer, ByVal flags As Integer, ByRef link As Integer) As Short
        Dim found As Unit = LAN().Find(Function(u) u.Address = name)
        If found IsNot Nothing Then
            Connected = found
        ElseIf Connected Is Nothing OrElse name <> Connected.Inst Then
            Return 3 'device not accessible
        End If
        LastLink = LastLink + 1
        link = LastLink
        Links.Add(link)
        Return 0
    End Function

    Public Function interface_name(ByVal index As Integer, ByRef name As String) As Short
        If Connected Is Nothing Then Return 3
        name = Connected.Inst
        Return 0
    End Function

    Public Function destroy_link(ByVal link As Integer) As Short
        If Not Links.Remove(link) Then Return 4 'invalid link identifier
        Return 0
    End Function

    Public Function disconnectEth488() As Short
        Connected = Nothing
        Links.Clear()
        Reply = Nothing
        Return 0
    End Function

    ' Runs one command; a query's reply waits for device_read.
    Public Function device_write(ByVal link As Integer, ByVal flags As Integer, ByVal text As String) As Short
        If Not Links.Contains(link) Then Return 4
        Dim cmd As String = text.TrimEnd(Chr(10))
        Dim arg As String = ""
        If InStr(cmd, " ") Then
            arg = Mid(cmd, InStr(cmd, " ") + 1)
            cmd = Left(cmd, InStr(cmd, " ") - 1)
        End If
        If Connected.Current.Locked And (cmd = "DIAG:REV" Or cmd = "DIAG:SN" Or cmd = "CAL:IDN") Then Return 11 'locked
        Select Case cmd
            Case "DIAG:IDN?" : Reply = Connected.Current.Idn & Chr(10)
            Case "CAL:IDN?" : Reply = Connected.Current.CalIdn & Chr(10)
            Case "CAL:LOCK?" : Reply = IIf(Connected.Current.Locked, "1", "0") & Chr(10)
            Case "CAL:LOCK" : Connected.Current.Locked = (arg = "1")
            Case "CAL:IDN" : Connected.Current.CalIdn = arg
            Case "CAL:DATE" : Connected.Current.CalDate = arg
            Case "DIAG:SN" : Connected.Current.Idn = SetField(Connected.Current.Idn, 2, arg)
            Case "DIAG:REV" : Connected.Current.Idn = SetField(Connected.Current.Idn, 3, arg)
            Case "*SAV" : Connected.Kept = Connected.Current
            Case Else : Return 8 'operation not supported
        End Select
        Return 0
    End Function

    Private Function SetField(ByVal idn As String, ByVal index As Integer, ByVal value As String) As String
        Dim f() As String = idn.Split(","c)
        f(index) = value
        Return String.Join(",", f)
    End Function

    Public Function device_read(ByVal link As Integer, ByVal flags As Integer, ByRef buffer As String, ByRef length As Integer, ByVal timeout As String) As Short
        If Not Links.Contains(link) Or Reply Is Nothing Then Return 15 'I/O timeout
        buffer = Reply
        length = Len(Reply)
        Reply = Nothing
        Return 0
    End Function

    Public Function commit_config() As Short
        If Connected Is Nothing Then Return 3
        Connected.Kept = Connected.Current
        Return 0
    End Function

    ' The unit comes back with its kept settings; every link and the connection are gone.
    Public Function reboot() As Short
        If Connected Is Nothing Then Return 3
        Connected.Current = Connected.Kept
        Return disconnectEth488()
    End Function

    Public Function reload_factory() As Short
        If Connected Is Nothing Then Return 3
        Connected.Current = Connected.Listed
        Return 0
    End Function

    ' Mode 0 reads the unit's MAC address, mode 1 writes it.
    Public Function mac_address(ByVal mode As Integer, ByRef mac As String) As Short
        If Connected Is Nothing Then Return 3
        If mode = 1 Then
            Connected.Current.Mac = mac
        Else
            mac = Connected.Current.Mac
        End If
        Return 0
    End Function

    Public Function flash_file(ByVal sector As Integer, ByVal fileName As String) As Short
        Return Store(CStr(sector), fileName)
    End Function

    ' Flashes each name of a ':'-separated, NUL-ended list.
    Public Function flash_websvc(ByVal list As String) As Short
        Dim ErrorCode As Short
        For Each name As String In list.TrimEnd(vbNullChar).Split(":"c)
            ErrorCode = Store(name, name)
            If ErrorCode <> 0 Then Return ErrorCode
        Next
        Return 0
    End Function

    ' Reads a file from the working folder into the connected unit's flash.
    Private Function Store(ByVal key As String, ByVal fileName As String) As Short
        If Connected Is Nothing Then Return 3
        If Not File.Exists(fileName) Then Return 17 'I/O error
        Connected.Flash(key) = File.ReadAllBytes(fileName)
        Return 0
    End Function

    Public Function queryBusStatus(ByVal link As Integer, ByVal type As Integer, ByVal status As Integer) As Short
        Return IIf(Links.Contains(link), 0, 4)
    End Function

    Public Function device_lock(ByVal link As Integer, ByVal flags As Integer, ByVal lock_timeout As Integer) As Short
        Return IIf(Links.Contains(link), 0, 4)
    End Function

    Public Function device_unlock(ByVal link As Integer) As Short
        Return IIf(Links.Contains(link), 0, 4)
    End Function

End Module
