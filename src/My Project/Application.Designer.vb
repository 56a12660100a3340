Namespace My
    ''' <summary>
    ''' The application framework's start: the default instance Arb_Editor_Main is the main form,
    ''' the same instance the dialogs read.
    ''' </summary>
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SG42_Arb_Editor_S.Arb_Editor_Main
        End Sub
    End Class
End Namespace
