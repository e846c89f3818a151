Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.TelveFenNET.SelectCont
        End Sub

        ''' <summary>
        ''' True when the program is started with the /safemode switch: SelectCont then restores
        ''' neither the saved MIDI ports nor the saved controller.
        ''' </summary>
        Public ReadOnly Property SafeMode() As Boolean
            Get
                For Each Arg As String In Me.CommandLineArgs
                    If String.Equals(Arg, "/safemode", StringComparison.OrdinalIgnoreCase) Then Return True
                Next
                Return False
            End Get
        End Property

    End Class

End Namespace
