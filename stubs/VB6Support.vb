' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility), which is
' not to be had here. Only the member that the form calls.
Namespace Global.Microsoft.VisualBasic.Compatibility.VB6
    Public Module Support
        ' The text of the list item at index, as the VB6 List property gave it.
        Public Function GetItemString(ByVal list As ComboBox, ByVal index As Integer) As String
            Return list.GetItemText(list.Items(index))
        End Function
    End Module
End Namespace
