''' <summary>
''' The object classes of CodeAlg's fields. Each is its own MyObj (the sender of its event frames)
''' and carries Props, the members the handlers reach by name: texts such as "Yes", "No",
''' "Nothing", file paths and colour files, which the control's own properties of the same name
''' would not take.
''' </summary>
Friend Class runF
    Inherits Form
    ''' <summary>
    ''' Raised when the window loads, after its designer values are set.
    ''' </summary>
    Public Shadows Event Created As EventHandler
    Public ReadOnly Props As New runFProps(Me)

    Public ReadOnly Property MyObj As Object
        Get
            Return Me
        End Get
    End Property

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        RaiseEvent Created(Me, EventArgs.Empty)
    End Sub
End Class

Friend Class runFProps
    Private ReadOnly okno As runF

    Public Sub New(ByVal okno As runF)
        Me.okno = okno
    End Sub

    ''' <summary>
    ''' The path of an .ico file, or "Nothing" for no icon.
    ''' </summary>
    Public WriteOnly Property Icon As Object
        Set(ByVal value As Object)
            If CStr(value) = "Nothing" Then
                okno.Icon = Nothing
            Else
                Using potok As New FileStream(RealPath(value), FileMode.Open, FileAccess.Read)
                    okno.Icon = New Drawing.Icon(potok)
                End Using
            End If
        End Set
    End Property

    Public WriteOnly Property Text As Object
        Set(ByVal value As Object)
            okno.Text = CStr(value)
        End Set
    End Property

    Public Sub Close()
        okno.Close()
    End Sub
End Class

Friend Class runTl
    Inherits DataGridView
    Public ReadOnly Props As New runTlProps(Me)

    Public ReadOnly Property MyObj As Object
        Get
            Return Me
        End Get
    End Property
End Class

''' <summary>
''' The table file holds one row a line, cells split by TAB, the column headers first. Rows and
''' columns count from 0; the shipped civilization.tab has No, Country and Benefits.
''' </summary>
Friend Class runTlProps
    Private ReadOnly tabl As runTl
    ' Set once a file is read, so that a table that was never read overwrites no file.
    Private otkryta As Boolean

    Public Sub New(ByVal tabl As runTl)
        Me.tabl = tabl
    End Sub

    Public Sub Opentable(ByVal filePath As Object)
        otkryta = False
        tabl.Rows.Clear()
        tabl.Columns.Clear()
        If Not File.Exists(RealPath(filePath)) Then Exit Sub
        Dim stroki = File.ReadAllLines(RealPath(filePath), System.Text.Encoding.UTF8)
        If stroki.Length = 0 Then Exit Sub
        For Each zagolovok In stroki(0).Split(ControlChars.Tab)
            tabl.Columns(tabl.Columns.Add(zagolovok, zagolovok)).SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        For Each stroka In stroki.Skip(1)
            If stroka <> "" Then tabl.Rows.Add(stroka.Split(ControlChars.Tab))
        Next
        If tabl.Rows.Count > 0 Then tabl.CurrentCell = tabl.Rows(0).Cells(0)
        otkryta = True
    End Sub

    Public Sub Savetable(ByVal filePath As Object)
        If Not otkryta Then Exit Sub
        Dim stroki As New List(Of String) From {String.Join(ControlChars.Tab, tabl.Columns.Cast(Of DataGridViewColumn).Select(Function(k) k.HeaderText))}
        For Each ryad As DataGridViewRow In tabl.Rows
            stroki.Add(String.Join(ControlChars.Tab, ryad.Cells.Cast(Of DataGridViewCell).Select(Function(y) CStr(If(y.Value, "")))))
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(RealPath(filePath))))
        File.WriteAllLines(RealPath(filePath), stroki, New System.Text.UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' The cell's text; "" for an empty cell or a row or column outside the table.
    ''' </summary>
    Public Property Itemvalue(ByVal row As Object, ByVal col As Object) As Object
        Get
            Dim y = Yacheika(row, col)
            If y Is Nothing OrElse y.Value Is Nothing OrElse IsDBNull(y.Value) Then Return ""
            Return CStr(y.Value)
        End Get
        Set(ByVal value As Object)
            Dim y = Yacheika(row, col)
            If y IsNot Nothing Then y.Value = CStr(value)
        End Set
    End Property

    Private Function Yacheika(ByVal row As Object, ByVal col As Object) As DataGridViewCell
        Dim r = CInt(ToDouble(row)), c = CInt(ToDouble(col))
        If r < 0 OrElse r >= tabl.Rows.Count OrElse c < 0 OrElse c >= tabl.Columns.Count Then Return Nothing
        Return tabl.Rows(r).Cells(c)
    End Function

    ''' <summary>
    ''' The index of the selected row, -1 when the table has none.
    ''' </summary>
    Public ReadOnly Property Selectedrows As Integer
        Get
            If tabl.CurrentRow IsNot Nothing Then Return tabl.CurrentRow.Index
            If tabl.SelectedRows.Count > 0 Then Return tabl.SelectedRows(0).Index
            Return -1
        End Get
    End Property

    Public WriteOnly Property Backcolor As Object
        Set(ByVal value As Object)
            Dim tsvet = ToColor(value)
            If tsvet.IsEmpty Then Exit Property
            tabl.BackgroundColor = tsvet
            tabl.DefaultCellStyle.BackColor = tsvet
        End Set
    End Property

    Public WriteOnly Property DefaultCellStyleSelectionBackColor As Object
        Set(ByVal value As Object)
            Dim tsvet = ToColor(value)
            If Not tsvet.IsEmpty Then tabl.DefaultCellStyle.SelectionBackColor = tsvet
        End Set
    End Property

    Public Sub Focus()
        tabl.Focus()
    End Sub
End Class

Friend Class runL
    Inherits ListBox
    Public ReadOnly Props As New runLProps(Me)

    Public ReadOnly Property MyObj As Object
        Get
            Return Me
        End Get
    End Property
End Class

Friend Class runLProps
    Private ReadOnly spisok As runL

    Public Sub New(ByVal spisok As runL)
        Me.spisok = spisok
    End Sub

    ''' <summary>
    ''' One item a line of the text; "" leaves the list empty.
    ''' </summary>
    Public WriteOnly Property Items As Object
        Set(ByVal value As Object)
            spisok.Items.Clear()
            spisok.Items.AddRange(CStr(value).Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries))
        End Set
    End Property

    Public ReadOnly Property Itemscount As Integer
        Get
            Return spisok.Items.Count
        End Get
    End Property

    Public ReadOnly Property Selecteditem As String
        Get
            If spisok.SelectedItem Is Nothing Then Return ""
            Return spisok.SelectedItem.ToString()
        End Get
    End Property

    Public Sub Focus()
        spisok.Focus()
    End Sub
End Class

Friend Class runPb
    Inherits PictureBox
    Public ReadOnly Props As New runPbProps(Me)

    Public ReadOnly Property MyObj As Object
        Get
            Return Me
        End Get
    End Property
End Class

Friend Class runPbProps
    Private ReadOnly kartinka As runPb

    Public Sub New(ByVal kartinka As runPb)
        Me.kartinka = kartinka
    End Sub

    ''' <summary>
    ''' The path of a picture file, or "Nothing" for no picture. The file is read into memory and
    ''' not kept open; a file that is no picture shows none.
    ''' </summary>
    Public WriteOnly Property Image As Object
        Set(ByVal value As Object)
            Dim staraya = kartinka.Image
            kartinka.Image = Nothing
            If staraya IsNot Nothing Then staraya.Dispose()
            If CStr(value) = "Nothing" Then Exit Property
            Try
                Using potok As New FileStream(RealPath(value), FileMode.Open, FileAccess.Read), loaded = Drawing.Image.FromStream(potok)
                    kartinka.Image = New Bitmap(loaded)
                End Using
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException
            End Try
        End Set
    End Property
End Class

Friend Class runLb
    Inherits Label
    Public ReadOnly Props As New runLbProps(Me)

    Public ReadOnly Property MyObj As Object
        Get
            Return Me
        End Get
    End Property
End Class

Friend Class runLbProps
    Private ReadOnly nadpis As runLb
    ' "Yes" or "No" as last set: the control reads hidden while its window is not shown.
    Private vidimost As String = "Yes"

    Public Sub New(ByVal nadpis As runLb)
        Me.nadpis = nadpis
    End Sub

    Public WriteOnly Property Text As Object
        Set(ByVal value As Object)
            nadpis.Text = CStr(value)
        End Set
    End Property

    Public WriteOnly Property Backcolor As Object
        Set(ByVal value As Object)
            Dim tsvet = ToColor(value)
            If Not tsvet.IsEmpty Then nadpis.BackColor = tsvet
        End Set
    End Property

    ''' <summary>
    ''' "Yes" shows the label and "No" hides it; other values change nothing.
    ''' </summary>
    Public Property Visible As Object
        Get
            Return vidimost
        End Get
        Set(ByVal value As Object)
            Select Case UCase(CStr(value))
                Case "YES" : vidimost = "Yes" : nadpis.Visible = True
                Case "NO" : vidimost = "No" : nadpis.Visible = False
            End Select
        End Set
    End Property
End Class

''' <summary>
''' A Windows Forms timer, so Tick runs on the window's thread.
''' </summary>
Friend Class runTm
    Inherits System.Windows.Forms.Timer
    Public ReadOnly Props As New runTmProps(Me)

    Public ReadOnly Property MyObj As Object
        Get
            Return Me
        End Get
    End Property
End Class

Friend Class runTmProps
    Private ReadOnly taimer As runTm

    Public Sub New(ByVal taimer As runTm)
        Me.taimer = taimer
    End Sub

    Public Sub Start()
        taimer.Start()
    End Sub

    Public Sub [Stop]()
        taimer.Stop()
    End Sub
End Class

''' <summary>
''' A memory cell: Value holds whatever is put in it.
''' </summary>
Friend Class runM
    Public Property Value As Object = ""

    Public ReadOnly Property Props As Object
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property MyObj As Object
        Get
            Return Me
        End Get
    End Property
End Class

''' <summary>
''' A useful object of the "_Useful objects" form; its name picks its Props: "_Files and paths"
''' or "_Date". The others have none that the program uses.
''' </summary>
Friend Class PoleznieObj
    Public ReadOnly Imya As String
    Public Props As Object

    Public Sub New(ByVal imya As String)
        Me.Imya = imya
        Select Case imya
            Case "_Files and paths" : Props = New FilesProps
            Case "_Date" : Props = New DateProps
        End Select
    End Sub

    Public ReadOnly Property MyObj As Object
        Get
            Return Me
        End Get
    End Property
End Class

Friend Class FilesProps
    ''' <summary>
    ''' "Yes" when the file exists, else "No".
    ''' </summary>
    Public Function Existfile(ByVal filePath As Object) As String
        Return If(File.Exists(RealPath(filePath)), "Yes", "No")
    End Function

    ''' <summary>
    ''' The file's text in the named encoding ("ascii", "UTF-8"); "" when there is no such file.
    ''' </summary>
    Public Function Openfile(ByVal filePath As Object, ByVal kodirovka As Object) As String
        If Not File.Exists(RealPath(filePath)) Then Return ""
        Return File.ReadAllText(RealPath(filePath), System.Text.Encoding.GetEncoding(CStr(kodirovka)))
    End Function
End Class

Friend Class DateProps
    Public Overridable ReadOnly Property Now As Date
        Get
            Return Date.Now
        End Get
    End Property

    Public Function Hour(ByVal d As Object) As Integer
        Return CDate(d).Hour
    End Function

    Public Function Minute(ByVal d As Object) As Integer
        Return CDate(d).Minute
    End Function

    Public Function Dayofmonth(ByVal d As Object) As Integer
        Return CDate(d).Day
    End Function

    Public Function Month(ByVal d As Object) As Integer
        Return CDate(d).Month
    End Function

    Public Function Year(ByVal d As Object) As Integer
        Return CDate(d).Year
    End Function
End Class
