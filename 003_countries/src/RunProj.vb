''' <summary>
''' The runtime that CodeAlg's handlers call: the start flag, the lookup of objects by unique name
''' ("Form.Object"), and the helper functions returnBoolean, ToDouble and MyZnak.
''' </summary>
Friend Module RunProj
    ''' <summary>
    ''' True while the window and its objects are created and get their designer values; every
    ''' handler returns at once while it is set.
    ''' </summary>
    Public isINITIALIZATED As Boolean

    ''' <summary>
    ''' Prefix of the runtime's own parameter names, e.g. MyZnak &amp; "KEY PRESSED".
    ''' </summary>
    Public Const MyZnak As String = "~"

    ''' <summary>
    ''' "Window1.List box1" gives the field Window10List_box10: each part with spaces as "_" and a
    ''' "0" after it. The field is read each time, so a field given a new instance gives the new one.
    ''' </summary>
    Public Function GetObjFromUniqName(ByVal UniqName As String) As Object
        Dim chasti = UniqName.Split("."c)
        Dim pole = GetType(CodeAlg).GetProperty(chasti(0).Replace(" ", "_") & "0" & chasti(chasti.Length - 1).Replace(" ", "_") & "0", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
        If chasti.Length <> 2 OrElse pole Is Nothing Then Throw New ArgumentException("No object with the unique name " & UniqName)
        Return pole.GetValue(Nothing, Nothing)
    End Function

    ''' <summary>
    ''' The result of a comparison as Boolean; Nothing counts as False.
    ''' </summary>
    Public Function returnBoolean(ByVal v As Object) As Boolean
        If v Is Nothing OrElse IsDBNull(v) Then Return False
        Return CBool(v)
    End Function

    ''' <summary>
    ''' A number or numeric text as Double; "", Nothing and other text give 0.
    ''' </summary>
    Public Function ToDouble(ByVal v As Object) As Double
        Dim d As Double
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        If TypeOf v Is String Then
            Double.TryParse(CStr(v), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
            Return d
        End If
        Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The code writes Windows paths, relative to the program's folder (the current directory).
    ''' </summary>
    Friend Function RealPath(ByVal filePath As Object) As String
        Return CStr(filePath).Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' The colour in the text of an .ini file: a colour name or "R, G, B". Color.Empty when unreadable.
    ''' </summary>
    Friend Function ToColor(ByVal tekst As Object) As Color
        Try
            Return CType(ComponentModel.TypeDescriptor.GetConverter(GetType(Color)).ConvertFromInvariantString(Trim(CStr(tekst))), Color)
        Catch ex As Exception
            Return Color.Empty
        End Try
    End Function

    ''' <summary>
    ''' Creates Window1's and "_Useful objects"' objects, gives them their designer values and
    ''' returns Window1. Created is raised when Window1 loads.
    ''' </summary>
    Friend Function CreateWindow1() As runF
        isINITIALIZATED = True
        Dim okno = Window10Window10
        okno.ClientSize = New Size(800, 560)
        okno.Text = "EXPLORER™ Country Observer"
        okno.StartPosition = FormStartPosition.CenterScreen

        With Window10Table10
            .SetBounds(10, 10, 380, 370)
            .ReadOnly = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            .RowHeadersVisible = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        End With
        Window10List_box10.SetBounds(10, 390, 380, 160)
        Window10Image10.SetBounds(400, 10, 160, 100)
        Window10Image10.SizeMode = PictureBoxSizeMode.Zoom
        Window10Label10.SetBounds(570, 10, 220, 100)
        Window10Label10.Font = New Font(okno.Font.FontFamily, 16, FontStyle.Bold)
        Window10Label10.TextAlign = ContentAlignment.MiddleCenter
        Window10Image20.SetBounds(400, 120, 390, 430)
        Window10Image20.SizeMode = PictureBoxSizeMode.StretchImage
        ' The description lies over the time-of-day picture and starts hidden.
        Window10Label20.SetBounds(400, 120, 390, 430)
        Window10Label20.Padding = New Padding(10)
        Window10Label20.Props.Visible = "No"
        okno.Controls.AddRange(New Control() {Window10Table10, Window10List_box10, Window10Image10, Window10Label10, Window10Label20, Window10Image20})
        Window10Stopwatch10.Interval = 1000

        _Useful_objects0_Useful_objects0.Text = "_Useful objects"
        _Useful_objects0_Useful_objects0.ShowInTaskbar = False
        isINITIALIZATED = False
        Return okno
    End Function
End Module

''' <summary>
''' The frame of one event, from the handler's start to Zavershit: its EventArgs give the event's
''' parameters. Frames nest when a handler raises another event.
''' </summary>
Friend Class PropertysSobyt
    Private Shared ReadOnly otkrytye As New List(Of PropertysSobyt)
    Private ReadOnly E As Object

    Public Sub New(ByVal obj As Object, ByVal e As Object, ByVal paramy As Object, ByVal imya As String)
        Me.E = e
        otkrytye.Add(Me)
    End Sub

    ''' <summary>
    ''' The event's parameter by name: MyZnak &amp; "KEY PRESSED" is the key's name ("Escape", "F1").
    ''' "" for a parameter the event does not have.
    ''' </summary>
    Public Function ParamyUp(ByVal imya As String) As String
        If imya = MyZnak & "KEY PRESSED" AndAlso TypeOf E Is KeyEventArgs Then Return DirectCast(E, KeyEventArgs).KeyCode.ToString()
        Return ""
    End Function

    ''' <summary>
    ''' Ends the frame, and any frame opened in it that a handler left unfinished.
    ''' </summary>
    Public Sub Zavershit()
        Dim i = otkrytye.LastIndexOf(Me)
        If i >= 0 Then otkrytye.RemoveRange(i, otkrytye.Count - i)
    End Sub
End Class
