' On each timer tick, writes the current date and time into the window title, then picks a night,
' morning, day or evening picture for the selected country by the current hour and shows it if
' that file exists. The hour is kept in Window1.Memory1 and the formatted timestamp in
' Window1.Memory2, and later steps read both back. The country name comes from column 1 of
' Window1.Table1's selected row.
Option Strict Off
Imports System.Math
Imports Microsoft.VisualBasic

Partial Module CodeAlg

    Public Sub Window10Stopwatch10_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Window10Stopwatch10.Tick
        ' While RunProj.isINITIALIZATED is True the tick returns at once, before any frame is
        ' created or any property is written.
        If RunProj.isINITIALIZATED = True Then Exit Sub
        ' The frame wraps this event as "Tick" and is closed by Zavershit at the end of the
        ' handler.
        Dim frame As New PropertysSobyt(Window10Stopwatch10.MyObj, e, Nothing, "Tick")
        ' Joins month, day, year, hour and minute as "month/day/year hour:minute", reading Now
        ' separately for each part.
        RunProj.GetObjFromUniqName("Window1.Memory2").Props.Value() = RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Month(RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Now) & "/" & RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Dayofmonth(RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Now) & "/" & RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Year(RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Now) & " " & RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Hour(RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Now) & ":" & RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Minute(RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Now)
        ' The title is built from Memory2, so the timestamp must be stored before this line runs.
        RunProj.GetObjFromUniqName("Window1.Window1").Props.Text = RunProj.GetObjFromUniqName("Window1.Memory2").Props.Value() & " - EXPLORER™ Country Observer"
        ' Stores the hour so that every branch below compares the same value instead of reading
        ' Now again.
        RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value() = RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Hour(RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Now)
        ' The hour ranges are 0–6 night, 7–11 morning, 12–18 day and 19 or later evening; for
        ' example, hour 15 fails this test and the 12 test, passes the 19 test and shows day.jpg.
        If returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value()) < 7) Then
            ' The path is "Explorerpedia\Countries\" plus the selected country plus
            ' ".png+\night.jpg"; Existfile's answer is compared to "Yes" without regard to case.
            If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows(), 1) & ".png+\night.jpg")) = UCase("Yes")) Then
                RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows(), 1) & ".png+\night.jpg"
            Else
                ' The literal string "Nothing" is assigned, not the Nothing keyword, when the
                ' picture file is missing.
                RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Nothing"
            End If
        ElseIf returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value()) >= 7) Then
            If returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value()) < 12) Then
                ' Same existence check and path pattern as the night branch, ending in
                ' morning.jpg.
                If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows(), 1) & ".png+\morning.jpg")) = UCase("Yes")) Then
                    RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows(), 1) & ".png+\morning.jpg"
                Else
                    RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Nothing"
                End If
            ElseIf returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value()) >= 12) Then
                If returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value()) < 19) Then
                    ' Same check, ending in day.jpg.
                    If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows(), 1) & ".png+\day.jpg")) = UCase("Yes")) Then
                        RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows(), 1) & ".png+\day.jpg"
                    Else
                        RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Nothing"
                    End If
                ElseIf returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value()) >= 19) Then
                    ' Evening branch, reached for hours of 19 or more.
                    If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows(), 1) & ".png+\evening.jpg")) = UCase("Yes")) Then
                        RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows(), 1) & ".png+\evening.jpg"
                    Else
                        RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Nothing"
                    End If
                End If
            End If
        End If
        ' Closes the frame opened at the start of the handler.
        frame.Zavershit()
    End Sub

End Module
