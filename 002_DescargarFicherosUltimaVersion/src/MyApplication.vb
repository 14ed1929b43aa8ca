Namespace My

    ''' <summary>
    ''' Start of the program: FormBajada is the main form, and the program ends when it closes.
    ''' </summary>
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New FormBajada
        End Sub

    End Class

End Namespace
