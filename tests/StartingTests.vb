Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

' One class: each test starts Spesometro.exe in a current folder of its own, which is one for the process.
Public Class StartingTests
    Implements IDisposable

    ''' <summary>
    ''' Base folder of the test run, where Spesometro.exe and cgv370.dll are expected, with any
    ''' trailing slash trimmed so that paths such as Bin &amp; "/patch" get exactly one separator.
    ''' </summary>
    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
    ''' <summary>
    ''' Values for Menu.exe.config, in order: the library, the application name and the name whose
    ''' Main class is looked up. The theory below swaps the first and third to provoke configuration
    ''' errors.
    ''' </summary>
    Private Shared ReadOnly Menu As String() = {"cgv370.dll", "Spesometro", "cgv370"}
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own empty temporary folder.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.GetTempPath() & Guid.NewGuid().ToString()).FullName

    ' The update server stand-in serves a patch with an entry in a sub-folder and one leading outside.
    Shared Sub New()
        Dim root As String = Directory.CreateDirectory(Path.GetTempPath() & Guid.NewGuid().ToString() & "/deploy").Parent.FullName
        Using zip As New ZipOutputStream(File.Create(root & "/deploy/spesometro.zip"))
            ' The second entry points above the folder it is unpacked into, so
            ' PatchIsUnzippedIntoTheBaseFolderOnly can check that it is not written.
            For Each name As String In {"patch/patched.txt", "../outside.txt"}
                zip.PutNextEntry(New ZipEntry(name))
                zip.WriteByte(65)
            Next
        End Using
        ' The thread is a background one so it does not keep the test process alive. Port 8766
        ' must match the URL written into Ergon.exe.config.
        Dim server As New Threading.Thread(Sub() UpdateServer.UpdateServer.Main({"http://localhost:8766/", root})) With {.IsBackground = True}
        server.Start()
        ' Waits until something listens on the port, so the first test does not run before the
        ' server is up.
        Do Until Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners().Any(Function(p) p.Port = 8766)
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    Public Sub New()
        ' The current directory is shared by the whole process. Start writes its config files
        ' relative to it, which is why all these tests stay in one class.
        Environment.CurrentDirectory = Folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes what the patch may have unpacked into Bin, so a later test cannot pass on a
        ' leftover file.
        If Directory.Exists(Bin & "/patch") Then Directory.Delete(Bin & "/patch", True)
        File.Delete(Bin & "/../outside.txt")
        Directory.Delete(Folder, True)
    End Sub

    ' Runs Spesometro.exe as it starts itself, answered by UserAnswers; returns what each dialog and window showed.
    Private Function Start(ByVal menuValues As String(), ByVal user As String, Optional ByVal fault As Boolean = False) As String()
        File.WriteAllText("Menu.exe.config", Config(menuValues))
        File.WriteAllText("Ergon.exe.config", Config({"", "", "", "", "http://localhost:8766/ergon"}))
        ' The new domain's base is Bin, so Spesometro.exe finds its libraries there. Its current
        ' directory is still this test's Folder.
        Dim domain As AppDomain = AppDomain.CreateDomain("Spesometro", Nothing, Bin & "/", Nothing, False)
        domain.SetData("user", user)
        domain.SetData("fault", fault)
        ' Runs Watch inside the new domain, so the Idle handler and the Answered list belong to
        ' that domain only.
        domain.DoCallBack(AddressOf UserAnswers.Watch)
        ' The 60-second limit turns a dialog that nobody answers into a failure instead of a hang.
        Assert.True(Task.Run(Sub() domain.ExecuteAssembly(Bin & "/Spesometro.exe")).Wait(60000), "Spesometro.exe did not end")
        Dim shown As String = domain.GetData("shown")
        AppDomain.Unload(domain)
        Return shown.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Shared Function Config(ByVal values As String()) As String
        ' Each value becomes an add element with no key. For example, {"a", "b"} gives
        ' <configuration><appSettings><add value="a"/><add
        ' value="b"/></appSettings></configuration>.
        Return "<configuration><appSettings>" & String.Concat(values.Select(Function(v) "<add value=""" & v & """/>")) & "</appSettings></configuration>"
    End Function

    <Fact>
    Public Sub UserCodeOpensTheWindowWithWhatTheLauncherHandsOver()
        ' Last() skips the login dialog that comes first. The fresh folder has no version file in
        ' this test.
        Assert.Equal("Spesometro - Utente mario - Versione Development - CodRep 1 - Main inizializzato True", Start(Menu, "mario").Last())
    End Sub

    <Theory>
    <InlineData("", "cgv370", "Manca parametro di configurazione <AppDll> ! ")>
    <InlineData("nessuna.dll", "cgv370", "Libreria <nessuna.dll> INESISTENTE ! ")>
    <InlineData("cgv370.dll", "nessuno", "Classe <nessuno.Main> INESISTENTE ! ")>
    Public Sub ConfigurationErrorEndsBeforeLogin(ByVal appDll As String, ByVal appDb As String, ByVal message As String)
        ' Texts joins the caption, the label and the button with spaces. So "Errore !", a message
        ' ending in a space and "OK" give "Errore ! " & message & " OK".
        Assert.Equal("Errore ! " & message & " OK", Assert.Single(Start({appDll, "Spesometro", appDb}, "mario")))
    End Sub

    <Fact>
    Public Sub PatchIsUnzippedIntoTheBaseFolderOnly()
        Start(Menu, Nothing)
        Assert.Equal("A", File.ReadAllText(Bin & "/patch/patched.txt"))
        Assert.False(File.Exists(Bin & "/../outside.txt"))
    End Sub

    <Fact>
    Public Sub LoginCancelEndsQuietlyAndAnEmptyUserWithItsMessage()
        Assert.Equal({"Login Utente OK Cancel"}, Start(Menu, Nothing))
        ' An empty user code is accepted by the dialog, and the program then shows its own
        ' message.
        Assert.Equal({"Login Utente OK Cancel", "Spesometro Manca Utente ...  :-(( OK"}, Start(Menu, ""))
    End Sub

    <Fact>
    Public Sub VersionIsTheFirstLineOfTheVersionFile()
        File.WriteAllLines("version", {"2026.12", "altro"})
        Assert.Contains("Versione 2026.12 -", Start(Menu, "mario").Last())
    End Sub

    <Fact>
    Public Sub ErrorInTheWindowAsksAbortOrIgnoreAndAbortEnds()
        ' The Paint handler throws "Guasto". The Abort button is the dialog's AcceptButton, so it
        ' is clicked and the program ends.
        Assert.Equal("Errore ! Guasto Abort Ignore", Start(Menu, "mario", fault:=True).Last())
    End Sub
End Class

' In the started program's domain, answers each new dialog as a user would: types the user code (Cancel
' when there is none), takes a message's first answer and closes the window, or with a fault makes it throw.
Friend Module UserAnswers
    ''' <summary>
    ''' Forms already handled, so a form is answered only once, although Idle fires many times.
    ''' </summary>
    Private ReadOnly Answered As New List(Of Form)

    Sub Watch()
        AddHandler Application.Idle, AddressOf Answer
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        Dim domain As AppDomain = AppDomain.CurrentDomain
        ' ToList takes a snapshot, because clicking or closing changes OpenForms during the loop.
        For Each form As Form In Application.OpenForms.Cast(Of Form).Except(Answered).ToList()
            Answered.Add(form)
            domain.SetData("shown", domain.GetData("shown") & Texts(form) & vbLf)
            If form.Text = "Login" AndAlso domain.GetData("user") Is Nothing Then
                form.CancelButton.PerformClick()
            ElseIf form.Text = "Login" Then
                ' Controls(0) is the FlowLayoutPanel that ShMem.Ask puts in the dialog.
                form.Controls(0).Controls.OfType(Of TextBox).Single().Text = domain.GetData("user")
                form.AcceptButton.PerformClick()
            ElseIf form.AcceptButton IsNot Nothing Then
                form.AcceptButton.PerformClick()
            ElseIf domain.GetData("fault") Then
                AddHandler form.Paint, Sub() Throw New InvalidOperationException("Guasto")
                form.Invalidate()
            Else
                form.Close()
            End If
        Next
    End Sub

    Private Function Texts(ByVal control As Control) As String
        ' Walks the controls depth first and drops empty texts. The login dialog gives "Login
        ' Utente OK Cancel", because its text box is still empty.
        Return String.Join(" ", {control.Text}.Concat(control.Controls.Cast(Of Control).Select(AddressOf Texts)).Where(Function(t) t <> ""))
    End Function
End Module
