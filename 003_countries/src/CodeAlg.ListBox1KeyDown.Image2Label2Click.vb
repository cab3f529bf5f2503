' Handles key and click events from the Window10 list box, image and label, and turns each into an
' action on a Window1 object looked up by unique name. Each handler returns at once while
' RunProj.isINITIALIZATED is true. Otherwise it opens a PropertysSobyt frame and calls Zavershit
' on it at the end. Escape closes Window1, F1 toggles Label2, F2 focuses Table1, the image shows
' Label2 and the label hides it.
Partial Module CodeAlg
#Region  "Window10"
#Region  "Свойства компонентов"
#Region "Window10List_box10"
#End Region
#Region "Window10Image20"
#End Region
#Region "Window10Label20"
#End Region
#End Region
#Region "Window10List_box10"
    Sub Window10List_box10_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Window10List_box10.KeyDown
        ' Exits before a frame exists, so this path needs no Zavershit.
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim frame As New PropertysSobyt(Window10List_box10.MyObj, e, Nothing, "Key down")
        ' UCase on both sides makes the key-name match case-insensitive.
        If returnBoolean(UCase(frame.ParamyUp(MyZnak & "KEY PRESSED")) = UCase("escape")) Then
            RunProj.GetObjFromUniqName("Window1.Window1").Props.Close()
        Else
            If returnBoolean(UCase(frame.ParamyUp(MyZnak & "KEY PRESSED")) = UCase("f1")) Then
                ' Visible holds "Yes" or "No" text, and any other value matches neither branch, so
                ' it stays unchanged.
                If returnBoolean(UCase(RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible) = UCase("No")) Then

                    RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible = "Yes"

                Else

                    If returnBoolean(UCase(RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible) = UCase("Yes")) Then

                        RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible = "No"

                    End If

                End If
            Else
                If returnBoolean(UCase(frame.ParamyUp(MyZnak & "KEY PRESSED")) = UCase("f2")) Then
                    RunProj.GetObjFromUniqName("Window1.Table1").Props.Focus()
                End If
            End If
        End If
        ' Every branch reaches this line, including unmatched keys.
        frame.Zavershit()
    End Sub
#End Region
#Region "Window10Image20"
    Sub Window10Image20_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Window10Image20.Click
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim frame As New PropertysSobyt(Window10Image20.MyObj, e, Nothing, "Click")
        RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible = "Yes"
        frame.Zavershit()
    End Sub
#End Region
#Region "Window10Label20"
    Sub Window10Label20_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Window10Label20.Click
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim frame As New PropertysSobyt(Window10Label20.MyObj, e, Nothing, "Click")
        RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible = "No"
        frame.Zavershit()
    End Sub
#End Region
#End Region
End Module
