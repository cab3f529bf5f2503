''' <summary>
''' The jobs of the country observer, through CodeAlg's handlers in the running window, on the
''' shipped data: France has every file, Japan a flag, style.ini and one benefit, Chile none.
''' </summary>
<Collection("Okno")>
Public Class CountryObserverTests
    Private ReadOnly okno As Okno

    Public Sub New(ByVal okno As Okno)
        Me.okno = okno
    End Sub

    Private Shared Sub Tsvet(ByVal ozhidaetsya As String, ByVal tsvet As Color)
        Dim o = ColorTranslator.FromHtml("#" & ozhidaetsya)
        Assert.True(Math.Abs(CInt(o.R) - tsvet.R) < 12 AndAlso Math.Abs(CInt(o.G) - tsvet.G) < 12 AndAlso Math.Abs(CInt(o.B) - tsvet.B) < 12, ozhidaetsya & " expected, got " & tsvet.ToString())
    End Sub

    Private Shared Function Piksel(ByVal kartinka As PictureBox) As Color
        Assert.NotNull(kartinka.Image)
        Return DirectCast(kartinka.Image, Bitmap).GetPixel(2, 2)
    End Function

    Private Shared Sub Klavisha(ByVal gde As String, ByVal k As Keys)
        If gde = "table" Then
            CodeAlg.Window10Table10_Keydown(CodeAlg.Window10Table10, New KeyEventArgs(k))
        Else
            CodeAlg.Window10List_box10_Keydown(CodeAlg.Window10List_box10, New KeyEventArgs(k))
        End If
    End Sub

    Private Shared Function Spisok() As String
        Return String.Join(",", CodeAlg.Window10List_box10.Items.Cast(Of Object))
    End Function

    <Fact>
    Public Sub Start_OpensTheTableAndShowsItsFirstCountry()
        okno.Vybrat("Chile")
        okno.NaUI(Sub()
                      CodeAlg.Window10Window10_Created(CodeAlg.Window10Window10, EventArgs.Empty)
                      Assert.Equal("France", CodeAlg.Window10Label10.Text)
                      Tsvet("2E8B57", CodeAlg.Window10Window10.Icon.ToBitmap().GetPixel(8, 8))
                      Tsvet("0055A4", Piksel(CodeAlg.Window10Image10))
                      Assert.NotNull(CodeAlg.Window10Image20.Image)
                      Assert.Equal("Wine,Cheese,Bread,Art", Spisok())
                      Assert.Equal(Color.RoyalBlue.ToArgb(), CodeAlg.Window10Table10.DefaultCellStyle.SelectionBackColor.ToArgb())
                      Tsvet("E6EBFA", CodeAlg.Window10Label10.BackColor)
                      Tsvet("E6EBFA", CodeAlg.Window10Table10.BackgroundColor)
                      Assert.StartsWith("France lies in western Europe", CodeAlg.Window10Label20.Text)
                      Assert.Contains("café", CodeAlg.Window10Label20.Text)
                      Assert.True(CodeAlg.Window10Stopwatch10.Enabled)
                  End Sub)
    End Sub

    <Fact>
    Public Sub SelectionChange_ShowsTheSelectedCountry()
        okno.Vybrat("France")
        okno.Vybrat("Japan")
        okno.NaUI(Sub()
                      Assert.Equal("Japan", CodeAlg.Window10Label10.Text)
                      Tsvet("FFFFFF", Piksel(CodeAlg.Window10Image10))
                      Assert.Equal("Rice", Spisok())
                      Tsvet("FFF0F0", CodeAlg.Window10Label20.BackColor)
                      ' No ascent.ini of its own: the Grayscale one, not France's.
                      Assert.Equal(Color.Gray.ToArgb(), CodeAlg.Window10Table10.DefaultCellStyle.SelectionBackColor.ToArgb())
                      ' Missing pictures and description leave none of France's.
                      Assert.Null(CodeAlg.Window10Image20.Image)
                      Assert.Equal("", CodeAlg.Window10Label20.Text)
                  End Sub)
    End Sub

    <Fact>
    Public Sub CountryWithoutFiles_FallsBackToGrayscaleAndNoPictures()
        okno.Vybrat("France")
        okno.Vybrat("Chile")
        okno.NaUI(Sub()
                      Assert.Equal("Chile", CodeAlg.Window10Label10.Text)
                      Tsvet("D3D3D3", CodeAlg.Window10Table10.BackgroundColor)
                      Tsvet("D3D3D3", CodeAlg.Window10Label10.BackColor)
                      Assert.Null(CodeAlg.Window10Image10.Image)
                      Assert.Null(CodeAlg.Window10Image20.Image)
                      Assert.Equal("", Spisok())
                  End Sub)
    End Sub

    <Theory>
    <InlineData("France", -1, "4")>
    <InlineData("Japan", -1, "0")>
    <InlineData("Japan", 0, "1")>
    Public Sub DoubleClick_WritesTheBenefitsRuleIntoColumn2(ByVal strana As String, ByVal punkt As Integer, ByVal ozhidaetsya As String)
        okno.Vybrat(strana)
        okno.NaUI(Sub()
                      CodeAlg.Window10List_box10.SelectedIndex = punkt
                      Dim ryad = CodeAlg.Window10Table10.CurrentRow
                      CodeAlg.Window10Table10_Celldoubleclick(CodeAlg.Window10Table10, New DataGridViewCellEventArgs(1, ryad.Index))
                      Assert.Equal(ozhidaetsya, ryad.Cells(2).Value)
                      Assert.Equal(strana, ryad.Cells(1).Value)
                  End Sub)
    End Sub

    <Theory>
    <InlineData("table")>
    <InlineData("list")>
    Public Sub Escape_ClosesTheWindow(ByVal gde As String)
        Dim prichina As CloseReason = CloseReason.None
        Dim otmena As FormClosingEventHandler = Sub(s, e)
                                                    prichina = e.CloseReason
                                                    e.Cancel = True
                                                End Sub
        okno.NaUI(Sub()
                      AddHandler CodeAlg.Window10Window10.FormClosing, otmena
                      Try
                          Klavisha(gde, Keys.Escape)
                      Finally
                          RemoveHandler CodeAlg.Window10Window10.FormClosing, otmena
                          CodeAlg.Window10Stopwatch10.Start()
                      End Try
                  End Sub)
        Assert.Equal(CloseReason.UserClosing, prichina)
    End Sub

    <Theory>
    <InlineData("table")>
    <InlineData("list")>
    Public Sub F1_SwitchesTheDescription(ByVal gde As String)
        okno.NaUI(Sub()
                      CodeAlg.Window10Label20.Props.Visible = "No"
                      Klavisha(gde, Keys.F1)
                      Assert.Equal("Yes", CodeAlg.Window10Label20.Props.Visible)
                      Assert.True(CodeAlg.Window10Label20.Visible)
                      Klavisha(gde, Keys.F1)
                      Assert.Equal("No", CodeAlg.Window10Label20.Props.Visible)
                      Assert.False(CodeAlg.Window10Label20.Visible)
                      ' Other keys do nothing.
                      Klavisha(gde, Keys.F3)
                      Assert.Equal("No", CodeAlg.Window10Label20.Props.Visible)
                  End Sub)
    End Sub

    <Fact>
    Public Sub F2_MovesFocusBetweenTableAndList()
        okno.NaUI(Sub()
                      Klavisha("table", Keys.F2)
                      Assert.Same(CodeAlg.Window10List_box10, CodeAlg.Window10Window10.ActiveControl)
                      Klavisha("list", Keys.F2)
                      Assert.Same(CodeAlg.Window10Table10, CodeAlg.Window10Window10.ActiveControl)
                  End Sub)
    End Sub

    <Fact>
    Public Sub PictureClick_ShowsTheDescription_DescriptionClick_HidesIt()
        okno.NaUI(Sub()
                      CodeAlg.Window10Label20.Props.Visible = "No"
                      CodeAlg.Window10Image20_Click(CodeAlg.Window10Image20, EventArgs.Empty)
                      Assert.True(CodeAlg.Window10Label20.Visible)
                      CodeAlg.Window10Label20_Click(CodeAlg.Window10Label20, EventArgs.Empty)
                      Assert.False(CodeAlg.Window10Label20.Visible)
                      Assert.Equal("No", CodeAlg.Window10Label20.Props.Visible)
                  End Sub)
    End Sub

    ''' <summary>
    ''' A clock stopped at a given time, in place of the _Date object's.
    ''' </summary>
    Friend Class Chasy
        Inherits DateProps
        Private ReadOnly vremya As Date

        Public Sub New(ByVal vremya As Date)
            Me.vremya = vremya
        End Sub

        Public Overrides ReadOnly Property Now As Date
            Get
                Return vremya
            End Get
        End Property
    End Class

    Private Sub Tik(ByVal vremya As Date)
        okno.NaUI(Sub()
                      Dim data = CodeAlg._Useful_objects0_Date0
                      Dim nastoyaschie = data.Props
                      data.Props = New Chasy(vremya)
                      Try
                          CodeAlg.Window10Stopwatch10_Tick(CodeAlg.Window10Stopwatch10, EventArgs.Empty)
                      Finally
                          data.Props = nastoyaschie
                      End Try
                  End Sub)
    End Sub

    <Fact>
    Public Sub Tick_ShowsDateAndTimeInTheTitle()
        Tik(New Date(2026, 3, 5, 19, 5, 0))
        Assert.Equal("3/5/2026 19:5 - EXPLORER™ Country Observer", okno.NaUI(Function() CodeAlg.Window10Window10.Text))
    End Sub

    <Theory>
    <InlineData(6, "000080")>
    <InlineData(7, "FFA500")>
    <InlineData(12, "FFFF00")>
    <InlineData(19, "800080")>
    Public Sub Tick_ShowsThePictureOfTheHourBand(ByVal chas As Integer, ByVal ozhidaetsya As String)
        okno.Vybrat("France")
        Tik(New Date(2026, 3, 5, chas, 0, 0))
        Assert.Equal(chas, CodeAlg.Window10Memory10.Value)
        Tsvet(ozhidaetsya, okno.NaUI(Function() Piksel(CodeAlg.Window10Image20)))
    End Sub

    <Fact>
    Public Sub Closing_StopsTheTimerAndSavesColumn2()
        okno.Vybrat("France")
        okno.NaUI(Sub()
                      CodeAlg.Window10List_box10.SelectedIndex = -1
                      CodeAlg.Window10Table10_Celldoubleclick(CodeAlg.Window10Table10, New DataGridViewCellEventArgs(1, 0))
                      CodeAlg.Window10Window10_Formclosing(CodeAlg.Window10Window10, New FormClosingEventArgs(CloseReason.UserClosing, False))
                      Assert.False(CodeAlg.Window10Stopwatch10.Enabled)
                      CodeAlg.Window10Stopwatch10.Start()
                  End Sub)
        Dim stroki = File.ReadAllLines(Path.Combine(okno.Papka, "Explorerpedia", "{Countries}", "civilization.tab"))
        Assert.Equal(New String() {"No" & vbTab & "Country" & vbTab & "Benefits", "1" & vbTab & "France" & vbTab & "4"}, stroki.Take(2))
        Assert.Equal(4, stroki.Length)
    End Sub

    <Fact>
    Public Sub TableThatWasNotRead_IsNotSavedOverTheFile()
        Dim put = Path.Combine(okno.Papka, "Explorerpedia", "{Countries}", "civilization.tab")
        Dim bylo = File.ReadAllText(put)
        okno.NaUI(Sub()
                      Dim tabl = CodeAlg.Window10Table10.Props
                      Try
                          tabl.Opentable("Explorerpedia\{Countries}\missing.tab")
                          Assert.Equal(0, CodeAlg.Window10Table10.Rows.Count)
                          ' The tick reads the selected row of the empty table.
                          CodeAlg.Window10Stopwatch10_Tick(CodeAlg.Window10Stopwatch10, EventArgs.Empty)
                          tabl.Savetable("Explorerpedia\{Countries}\civilization.tab")
                      Finally
                          tabl.Opentable("Explorerpedia\{Countries}\civilization.tab")
                      End Try
                  End Sub)
        Assert.Equal(bylo, File.ReadAllText(put))
    End Sub

    <Fact>
    Public Sub UsefulObjectsForm_ClosedByTheUser_IsOnlyHidden()
        okno.NaUI(Sub()
                      Dim forma = CodeAlg._Useful_objects0_Useful_objects0
                      forma.Show()
                      forma.Close()
                      Assert.False(forma.IsDisposed)
                      Assert.False(forma.Visible)
                  End Sub)
    End Sub
End Class
