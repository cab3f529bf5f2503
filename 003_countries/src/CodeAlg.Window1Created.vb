' Fills the country window with content when its Created event fires, unless
' RunProj.isINITIALIZATED is already set. Table1 is opened first, and the text in column 1 of its
' selected row then serves as a key for every later lookup. Each item is read from the folder
' "Explorerpedia\Countries\<key>.png+\", and a missing file falls back to a grayscale file, an
' empty string or the literal "Nothing". File existence is tested by comparing Existfile's result
' with "Yes" after UCase on both sides, so any letter case of yes matches. A PropertysSobyt frame
' is opened before this work and closed by Zavershit after it.
Partial Module CodeAlg

    Sub Window10Window10_Created(ByVal sender As Object, ByVal e As System.EventArgs) Handles Window10Window10.Created
        ' This exit comes before the frame is created, so it needs no matching Zavershit call.
        If RunProj.isINITIALIZATED Then Exit Sub
        ' frame is closed by Zavershit at the end of this handler. Any early exit added
        ' below should call Zavershit first so the two stay paired.
        Dim frame As New PropertysSobyt(Window10Window10.MyObj, e, Nothing, "Created")

        ' If the icon file is missing, the icon is set to the string "Nothing" rather than to an
        ' empty value.
        If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Icons\countries.ico")) = UCase("Yes")) Then RunProj.GetObjFromUniqName("Window1.Window1").Props.Icon = "Explorerpedia\Icons\countries.ico" Else RunProj.GetObjFromUniqName("Window1.Window1").Props.Icon = "Nothing"

        ' The table must be opened before anything reads Selectedrows and Itemvalue, because every
        ' path below is built from the selected row's column 1.
        RunProj.GetObjFromUniqName("Window1.Table1").Props.Opentable("Explorerpedia\{Countries}\civilization.tab")
        ' Nothing in this handler reads the stopwatch after starting it.
        RunProj.GetObjFromUniqName("Window1.Stopwatch1").Props.Start()
        'BackColor
        If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\ascent.ini")) = UCase("Yes")) Then RunProj.GetObjFromUniqName("Window1.Table1").Props.DefaultCellStyleSelectionBackColor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\ascent.ini", "ascii") Else RunProj.GetObjFromUniqName("Window1.Table1").Props.DefaultCellStyleSelectionBackColor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Colors\Grayscale\ascent.ini", "ascii")

        ' One style.ini supplies a single colour value for Table1, Label1 and Label2, and the same
        ' file is opened once for each of the three controls.
        If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\style.ini")) = UCase("Yes")) Then
            RunProj.GetObjFromUniqName("Window1.Table1").Props.Backcolor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\style.ini", "ascii")
            RunProj.GetObjFromUniqName("Window1.Label1").Props.Backcolor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\style.ini", "ascii")
            RunProj.GetObjFromUniqName("Window1.Label2").Props.Backcolor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\style.ini", "ascii")
        Else
            ' Without a country style file, all three controls take the grayscale style, so they
            ' match each other in both branches.
            RunProj.GetObjFromUniqName("Window1.Table1").Props.Backcolor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Colors\Grayscale\style.ini", "ascii")
            RunProj.GetObjFromUniqName("Window1.Label1").Props.Backcolor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Colors\Grayscale\style.ini", "ascii")
            RunProj.GetObjFromUniqName("Window1.Label2").Props.Backcolor = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Colors\Grayscale\style.ini", "ascii")
        End If
        ' Label1 shows the key itself, which is the same text used to build the folder paths.
        RunProj.GetObjFromUniqName("Window1.Label1").Props.Text = RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1)

        ' The whole text of benefits.list is assigned to Items in one step. Assigning an empty
        ' string when the file is missing replaces whatever the list held before.
        If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\benefits.list")) = UCase("Yes")) Then RunProj.GetObjFromUniqName("Window1.List box1").Props.Items = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\benefits.list", "ascii") Else RunProj.GetObjFromUniqName("Window1.List box1").Props.Items = ""

        ' The country image sits beside its folder: the key plus ".png" is the picture, and the
        ' key plus ".png+" is the folder that holds the other files.
        If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png")) = UCase("Yes")) Then RunProj.GetObjFromUniqName("Window1.Image1").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png" Else RunProj.GetObjFromUniqName("Window1.Image1").Props.Image = "Nothing"

        RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value = RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Hour(RunProj.GetObjFromUniqName("_Useful objects._Date").Props.Now)
        ' The hour picks one of four images: 0–6 night, 7–11 morning, 12–18 day and 19 or later
        ' evening. For example, at hour 14 the value is not below 7, is at least 7, is not below
        ' 12, is at least 12 and is below 19, so day.jpg is chosen. In every branch, a missing
        ' file sets Image2 to "Nothing".
        If returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value) < 7) Then
            If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\night.jpg")) = UCase("Yes")) Then RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\night.jpg" Else RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Nothing"
        ElseIf returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value) >= 7) Then
            If returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value) < 12) Then
                If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\morning.jpg")) = UCase("Yes")) Then RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\morning.jpg" Else RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Nothing"
            ElseIf returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value) >= 12) Then
                If returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value) < 19) Then
                    If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\day.jpg")) = UCase("Yes")) Then RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\day.jpg" Else RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Nothing"
                ElseIf returnBoolean(ToDouble(RunProj.GetObjFromUniqName("Window1.Memory1").Props.Value) >= 19) Then
                    If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\evening.jpg")) = UCase("Yes")) Then RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\evening.jpg" Else RunProj.GetObjFromUniqName("Window1.Image2").Props.Image = "Nothing"
                End If
            End If
        End If
        ' The description is read as UTF-8, while the .ini and .list files above are read as
        ' ASCII. If the file is missing, Label2's text is cleared.
        If returnBoolean(UCase(RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Existfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\description.txt")) = UCase("Yes")) Then RunProj.GetObjFromUniqName("Window1.Label2").Props.Text = RunProj.GetObjFromUniqName("_Useful objects._Files and paths").Props.Openfile("Explorerpedia\Countries\" & RunProj.GetObjFromUniqName("Window1.Table1").Props.Itemvalue(RunProj.GetObjFromUniqName("Window1.Table1").Props.Selectedrows, 1) & ".png+\description.txt", "UTF-8") Else RunProj.GetObjFromUniqName("Window1.Label2").Props.Text = ""

        ' This closes the frame opened at the top. Any code added after this call would run
        ' outside that frame.
        frame.Zavershit()
    End Sub
End Module
