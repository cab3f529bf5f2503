Imports System.Threading

''' <summary>
''' The program as it starts: Window1 created by RunProj.CreateWindow1 and run on its own thread,
''' in a copy of the shipped Explorerpedia folder that is the current directory.
''' </summary>
Public Class Okno
    Implements IDisposable
    Public ReadOnly Papka As String = Path.Combine(Path.GetTempPath(), "countries-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly potok As Thread

    Public Sub New()
        Kopirovat(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Explorerpedia"), Path.Combine(Papka, "Explorerpedia"))
        Environment.CurrentDirectory = Papka
        Dim pokazano As New ManualResetEventSlim()
        potok = New Thread(Sub()
                               Dim w = RunProj.CreateWindow1()
                               AddHandler w.Shown, Sub() pokazano.Set()
                               Application.Run(w)
                           End Sub)
        potok.SetApartmentState(ApartmentState.STA)
        potok.Start()
        If Not pokazano.Wait(60000) Then Throw New TimeoutException("Window1 did not open")
    End Sub

    Private Shared Sub Kopirovat(ByVal iz As String, ByVal v As String)
        Directory.CreateDirectory(v)
        For Each f In Directory.GetFiles(iz)
            File.Copy(f, Path.Combine(v, Path.GetFileName(f)))
        Next
        For Each d In Directory.GetDirectories(iz)
            Kopirovat(d, Path.Combine(v, Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>
    ''' Runs on the window's thread, between timer ticks.
    ''' </summary>
    Public Function NaUI(Of T)(ByVal f As Func(Of T)) As T
        Return DirectCast(CodeAlg.Window10Window10.Invoke(f), T)
    End Function

    Public Sub NaUI(ByVal a As Action)
        CodeAlg.Window10Window10.Invoke(a)
    End Sub

    ''' <summary>
    ''' Selects the table row of the country, as a click would; SelectionChanged follows.
    ''' </summary>
    Public Sub Vybrat(ByVal strana As String)
        NaUI(Sub()
                 For Each r As DataGridViewRow In CodeAlg.Window10Table10.Rows
                     If CStr(r.Cells(1).Value) = strana Then CodeAlg.Window10Table10.CurrentCell = r.Cells(0)
                 Next
             End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        NaUI(Sub() Application.ExitThread())
        potok.Join(10000)
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Papka, True)
    End Sub
End Class

<CollectionDefinition("Okno")>
Public Class OknoCollection
    Implements ICollectionFixture(Of Okno)
End Class
