Partial Module CodeAlg
    Public Sub _Useful_objects0_Useful_objects0_Formclosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles _Useful_objects0_Useful_objects0.FormClosing
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim frame As New PropertysSobyt(_Useful_objects0_Useful_objects0.MyObj, e, Nothing, "Form closing")
        ' The hidden form holds the useful objects that Window1's handlers use, so a close by the
        ' user only hides it. Any other close needs nothing here: Window1's own closing already
        ' stops the timer and saves the table.
        If e.CloseReason = System.Windows.Forms.CloseReason.UserClosing Then
            e.Cancel = True
            _Useful_objects0_Useful_objects0.Hide()
        End If
        frame.Zavershit()
    End Sub
End Module
