' Handles Window1's closing and Table1's cell double-click and key-down events. Each handler exits
' at once while RunProj.isINITIALIZATED is true, otherwise wraps its work between creating a
' PropertysSobyt frame and calling frame.Zavershit. Controls are looked up by unique name. Closing
' stops the stopwatch and saves the table; double-click writes a count into the selected row; keys
' close the window, toggle Label2 or focus the list box.
Partial Module CodeAlg 
Public Sub Window10Window10_Formclosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Window10Window10.FormClosing
If RunProj.isINITIALIZATED Then Exit Sub
Dim frame As New PropertysSobyt(Window10Window10.MyObj, e, Nothing, "Form closing")

RunProj.GetObjFromUniqName("Window1.Stopwatch1").Props.Stop()


' Saving happens after the stopwatch is stopped, using a path relative to the working directory.
RunProj.GetObjFromUniqName("Window1.Table1").Props.Savetable("Explorerpedia\{Countries}\civilization.tab")

frame.Zavershit()
End Sub




Public Sub Window10Table10_Celldoubleclick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Window10Table10.CellDoubleClick
If RunProj.isINITIALIZATED Then Exit Sub
Dim frame As New PropertysSobyt(Window10Table10.MyObj, e, Nothing, "Cell double click")

' With at most one item, column 2 gets 1 if an item is selected, else 0. Otherwise it gets the
' item count, so 5 items writes 5.
If returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.List box1").Props.Itemscount) <= 1.0) Then


If UCase(RunProj.GetObjFromUniqName("Window1.List box1").Props.Selecteditem) = UCase("") Then
RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 2) =  0
Else
RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 2) = 1
End If


Else


RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 2) = RunProj.GetObjFromUniqName("Window1.List box1").Props.Itemscount

End If

frame.Zavershit()
End Sub
Public Sub Window10Table10_Keydown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Window10Table10.KeyDown
If RunProj.isINITIALIZATED Then Exit Sub
Dim frame As New PropertysSobyt(Window10Table10.MyObj, e, Nothing, "Key down")

' The key name is compared case-insensitively, and keys other than Escape, F1 and F2 do nothing.
If returnBoolean(UCase(frame.ParamyUp( MyZnak & "KEY PRESSED"))  = UCase("escape")) Then

RunProj.GetObjFromUniqName("Window1.Window1").Props.Close

Elseif returnBoolean(UCase(frame.ParamyUp( MyZnak & "KEY PRESSED")) = UCase("f1")) Then


' Visibility is held as the text "Yes" or "No", and any other value is left unchanged.
If returnBoolean(UCase(RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible) = UCase("No")) Then
RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible = "Yes"

Elseif returnBoolean(UCase(RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible) = UCase("Yes")) Then
RunProj.GetObjFromUniqName("Window1.Label2").Props.Visible = "No"

End If

Elseif returnBoolean(UCase(frame.ParamyUp( MyZnak & "KEY PRESSED")) = UCase("f2")) Then

RunProj.GetObjFromUniqName("Window1.List box1").Props.Focus

End If

frame.Zavershit()
End Sub


End Module
