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
        ' Handlers do nothing while the project is still initialising, so setup cannot close the
        ' window, move focus or change the caption.
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim sobiatmp As New PropertysSobyt(Window10List_box10.MyObj, e, Nothing, "Key down")
        ' Both sides are upper-cased, so the key name matches in any case. Only Escape, F1 and F2
        ' act, and other keys fall through.
        If returnBoolean(UCase(sobiatmp.ParamyUp(MyZnak & "KEY PRESSED")) = UCase("escape")) Then             '5.1.1
            RunProj.GetObjFromUniqName("Window1.Window1").Props.Close()      '7.3.2
        Else
            If returnBoolean(UCase(sobiatmp.ParamyUp(MyZnak & "KEY PRESSED")) = UCase("f1")) Then             '5.1.2
                ' Visible holds the text "Yes" or "No" and is compared without regard to case, so
                ' any other value leaves the caption unchanged on F1.
                If returnBoolean(UCase(RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible) = UCase("No")) Then       '2.5.1

                    RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible = "Yes"                         '7.3.2

                Else

                    If returnBoolean(UCase(RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible) = UCase("Yes")) Then       '2.5.1

                        RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible = "No"                         '7.3.2

                    End If

                End If
            Else
                If returnBoolean(UCase(sobiatmp.ParamyUp(MyZnak & "KEY PRESSED")) = UCase("f2")) Then             '5.1.3
                    RunProj.GetObjFromUniqName("Window1.Table1").Props.Focus()        '7.3.2
                End If
            End If
        End If
        ' Runs on every key path after whichever branch acted.
        sobiatmp.Zavershit()
    End Sub
#End Region
#Region "Window10Image20"
    Sub Window10Image20_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Window10Image20.Click
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim sobiatmp As New PropertysSobyt(Window10Image20.MyObj, e, Nothing, "Click")
        RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible = "Yes"         '4.2
        sobiatmp.Zavershit()
    End Sub
#End Region
#Region "Window10Label20"
    Sub Window10Label20_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Window10Label20.Click
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim sobiatmp As New PropertysSobyt(Window10Label20.MyObj, e, Nothing, "Click")
        RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible = "No"         '4.2
        sobiatmp.Zavershit()
    End Sub
#End Region
#End Region
End Module
