Imports System.IO
Imports System.Threading

''' <summary>
''' Uses the program as a person does: its main form, the default instance of Form1 that the start
''' shows, runs on a thread of its own, and a timer answers each dialog that opens meanwhile.
''' </summary>
Friend Module Uzytkownik
    ''' <summary>The file picked in the next file dialog; Nothing presses Cancel.</summary>
    Public Plik As String
    ''' <summary>The titles of the other windows (the folder dialog, messages), each closed with OK.</summary>
    Public ReadOnly Okna As New List(Of String)

    ' Every window lives on one thread, for the module's progress window is made once, on the
    ' thread that first reads.
    Private ReadOnly Zadania As New Collections.Concurrent.BlockingCollection(Of Action)
    Private ReadOnly Watek As Thread = Watek_Okien()

    Private Function Watek_Okien() As Thread
        Dim W As New Thread(Sub()
                                For Each Zadanie As Action In Zadania.GetConsumingEnumerable
                                    Zadanie()
                                Next
                            End Sub) With {.IsBackground = True}
        W.SetApartmentState(ApartmentState.STA)
        W.Start()
        Return W
    End Function

    Public Sub Uruchom(ByVal Dzialanie As Action(Of Form1))
        Dim Blad As Exception = Nothing
        Dim Koniec As New ManualResetEventSlim
        Okna.Clear()
        Zadania.Add(
            Sub()
                Dim Zegar As New System.Windows.Forms.Timer With {.Interval = 100}
                AddHandler Zegar.Tick, Sub() Odpowiedz()
                Try
                    Dim Okno As Form1 = JK_ImportVAT_XML.My.MyProject.Forms.Form1
                    Okno.Show()
                    Zegar.Start()
                    Dzialanie(Okno)
                    Okno.Close()
                Catch ex As Exception
                    Blad = ex
                Finally
                    Zegar.Dispose()
                    Koniec.Set()
                End Try
            End Sub)
        Koniec.Wait()
        If Blad IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Blad).Throw()
    End Sub

    ''' <summary>Presses the read button with Sciezka to be picked in the file dialog.</summary>
    Public Sub Wczytaj(ByVal Okno As Form1, ByVal Sciezka As String)
        Plik = Sciezka
        Okno.Button_Wczytaj.PerformClick()
    End Sub

    ''' <summary>Writes a file of a new folder and gives its path.</summary>
    Public Function Zapisz(ByVal Nazwa As String, ByVal Tresc As String, Optional ByVal Kodowanie As Text.Encoding = Nothing) As String
        Dim Sciezka As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString, Nazwa)
        Directory.CreateDirectory(Path.GetDirectoryName(Sciezka))
        File.WriteAllText(Sciezka, Tresc, If(Kodowanie, Text.Encoding.UTF8))
        Return Sciezka
    End Function

    Private Sub Odpowiedz()
        For Each Okno As Form In Application.OpenForms.Cast(Of Form).ToList
            If Not Okno.Visible OrElse TypeOf Okno Is Form1 OrElse TypeOf Okno Is JK_Bibliotekax_4.JK_Progress Then Continue For
            Dim Przycisk As String = "OK"
            If Okno.Text = "Open" Then
                Przycisk = If(Plik Is Nothing, "Cancel", "Open")
                Okno.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Plik
            Else
                Okna.Add(Okno.Text)
            End If
            Okno.Controls.OfType(Of Button).First(Function(b) b.Text = Przycisk).PerformClick()
        Next
    End Sub
End Module
