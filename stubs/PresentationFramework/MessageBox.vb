' Stand-in for WPF's System.Windows.MessageBox (PresentationFramework), which Mono lacks: the
' message is shown by a Windows Forms message box. The enum numbers are those of the reference
' assemblies, and they equal those of the Windows Forms enums.
Namespace System.Windows

    Public Enum MessageBoxButton
        OK = 0
    End Enum

    Public Enum MessageBoxImage
        [Error] = 16
    End Enum

    Public Enum MessageBoxResult
        None = 0
        OK = 1
    End Enum

    Public NotInheritable Class MessageBox
        Public Shared Function Show(ByVal messageBoxText As String, ByVal caption As String, ByVal button As MessageBoxButton, ByVal icon As MessageBoxImage) As MessageBoxResult
            Return CType(Forms.MessageBox.Show(messageBoxText, caption, CType(button, Forms.MessageBoxButtons), CType(icon, Forms.MessageBoxIcon)), MessageBoxResult)
        End Function
    End Class

End Namespace
