' Refreshes the country detail area of the window whenever the table's selection changes, using
' files found under the Explorerpedia\Countries directory. The value in column 1 of the selected
' row is the key: it names the main picture "<key>.png" and a sibling folder "<key>.png+" that
' holds ascent.ini, style.ini, benefits.list, description.txt and the night, morning, day and
' evening pictures. Each item is loaded only after Existfile reports it is present. Otherwise a
' grayscale default, an empty string or the literal string "Nothing" is assigned. The current hour
' is staged in Window1.Memory1 and decides which time-of-day picture Image2 shows. Every control
' is reached by its unique name through RunProj.GetObjFromUniqName.
Partial Module CodeAlg
    ''' <summary>
    ''' Selection changed
    ''' </summary>
    Public Sub Window10Table10_Selectionchanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Window10Table10.SelectionChanged
        ' While RunProj.isINITIALIZATED is set, the handler returns before any file is read and
        ' before the frame is created. Selection changes raised in that state therefore leave
        ' every control as it was, and no Zavershit call is needed on this exit.
        If RunProj.isINITIALIZATED Then
            Exit Sub
        End If
        ' frame is opened for this event and closed by Zavershit at the end of the handler.
        Dim frame As New PropertysSobyt(Window10Table10.MyObj, e, Nothing, "Selection changed")


        ' Existfile's answer is upper-cased and compared with "YES", so "yes", "Yes" or "YES" all
        ' count as present. The whole text of ascent.ini, read as "ascii", is assigned unchanged
        ' as the selection highlight color. A missing file falls back to the grayscale ascent.ini.
        If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\ascent.ini")) = UCase("Yes")) Then
            RunProj.GetObjFromUniqName("Window1.Table1").Props.DefaultCellStyleSelectionBackColor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\ascent.ini", "ascii")
        Else
            RunProj.GetObjFromUniqName("Window1.Table1").Props.DefaultCellStyleSelectionBackColor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Colors\Grayscale\ascent.ini", "ascii")
        End If

        ' A single style.ini supplies the Backcolor for three controls: the table, Label1 and
        ' Label2. That keeps the three controls the same color. When the country has no style.ini,
        ' all three take the grayscale style.ini instead.
        If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\style.ini")) = UCase("Yes")) Then
            RunProj.GetObjFromUniqName("Window1.Table1").Props.Backcolor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\style.ini", "ascii")

            RunProj.GetObjFromUniqName("Window1.Label1").Props.Backcolor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\style.ini", "ascii")

            RunProj.GetObjFromUniqName("Window1.Label2").Props.Backcolor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\style.ini", "ascii")
        Else
            RunProj.GetObjFromUniqName("Window1.Table1").Props.Backcolor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Colors\Grayscale\style.ini", "ascii")

            RunProj.GetObjFromUniqName("Window1.Label1").Props.Backcolor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Colors\Grayscale\style.ini", "ascii")

            RunProj.GetObjFromUniqName("Window1.Label2").Props.Backcolor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Colors\Grayscale\style.ini", "ascii")
        End If

        ' Label1 shows the key itself, the same selected value that every path in this handler is
        ' built from.
        RunProj.GetObjFromUniqName("Window1.Label1").Props.Text = RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1)


        ' The full content of benefits.list is assigned to the list box Items in one step. When
        ' the file is absent, assigning "" replaces whatever list the previously selected country
        ' left there.
        If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\benefits.list")) = UCase("Yes")) Then
            RunProj.GetObjFromUniqName("Window1.List box1").Props.Items = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\benefits.list", "ascii")
        Else
            RunProj.GetObjFromUniqName("Window1.List box1").Props.Items = ""
        End If

        ' The main picture is the "<key>.png" file itself, which is a different path from the
        ' "<key>.png+" folder used for the other files. If the picture is missing, Image receives
        ' the string "Nothing" rather than the VB Nothing value.
        If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png")) = UCase("Yes")) Then
            RunProj.GetObjFromUniqName("Window1.Image1").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png"
        Else
            RunProj.GetObjFromUniqName("Window1.Image1").Props.Image = "Nothing"
        End If
        RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value = RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Hour(RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Now)
        ' The hour ranges work out as follows: 0 to 6 gives night, 7 to 11 morning, 12 to 18 day,
        ' and 19 to 23 evening. For example, hour 15 fails < 7, passes >= 7, fails < 12, passes >=
        ' 12 and passes < 19, so day.jpg is chosen.
        If returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value) < 7) Then

            If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\night.jpg")) = UCase("Yes")) Then
                RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\night.jpg"
            Else
                ' Each time-of-day branch assigns Image2 something, either the picture or
                ' "Nothing", so a picture from the earlier selection is replaced.
                RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Nothing"
            End If
        ElseIf returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value) >= 7) Then
            ' Only hours 7 and above reach this test, because the < 7 case was handled above.
            If returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value) < 12) Then

                If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\morning.jpg")) = UCase("Yes")) Then
                    RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\morning.jpg"
                Else
                    RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Nothing"
                End If
            ElseIf returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value) >= 12) Then
                If returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value) < 19) Then

                    If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\day.jpg")) = UCase("Yes")) Then
                        RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\day.jpg"
                    Else
                        RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Nothing"
                    End If

                ElseIf returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value) >= 19) Then

                    ' This branch is entered only when the hour is not below 19, which covers
                    ' hours 19 through 23.
                    If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\evening.jpg")) = UCase("Yes")) Then
                        RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\evening.jpg"
                    Else
                        RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Nothing"
                    End If

                End If
            End If
        End If

        ' description.txt is read with "UTF-8", while the .ini and .list files are read with
        ' "ascii". Label2 is cleared to "" when the file is absent, so the previous description
        ' does not remain.
        If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\description.txt")) = UCase("Yes")) Then
            RunProj.GetObjFromUniqName("Window1.Label2").Props.Text = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\description.txt", "UTF-8")
        Else
            RunProj.GetObjFromUniqName("Window1.Label2").Props.Text = ""
        End If

        ' Zavershit closes the frame opened at the start of the handler, and it runs only after
        ' every control has been updated.
        frame.Zavershit()
    End Sub

End Module
