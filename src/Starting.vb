Imports Custom
Imports System.Threading
Imports System.Net
imports system.xml
imports ICSharpCode.SharpZipLib
imports ICSharpCode.SharpZipLib.Zip
imports System.IO
Imports System.Web

Module Starting
    ''' <summary>
    ''' Base address for patch downloads; LoadConf fills it from the fifth add entry of
    ''' Ergon.exe.config, and DownloadPatch appends a fixed query path to it.
    ''' </summary>
    Private UpdateUrl As String
    Dim Mem As New Custom.ShMem
    Dim Crypt As New Custom.Text.Crypt
    ''' <summary>
    ''' Startup runs in a fixed order: load configuration, check the three required settings, load
    ''' the application library and its entry class, download the patch, log in, initialize, then
    ''' run the main form. Every failure before Application.Run shows a message and returns, so the
    ''' form is never opened.
    ''' </summary>
    Sub Main()
        ' Registered first so that exceptions raised on the UI thread after Application.Run begins
        ' reach Application_ThreadException.
        AddHandler Application.ThreadException, AddressOf Application_ThreadException
        ' LoadConf and the version check open relative file names, which resolve against this same
        ' working directory.
        Mem.AppPath = Environment.CurrentDirectory
        Try
            LoadConf()
        Catch ex As Exception
            Mem.ShowMsg(ex)
            Exit Sub
        End Try
        If Mem.AppName = "" Then
            Mem.ShowMsg("Manca parametro di configurazione <AppName> ! ", "Errore !")
            Exit Sub
        End If

        If Mem.AppDb = "" Then
            Mem.ShowMsg("Manca parametro di configurazione <AppDb> ! ", "Errore !")
            Exit Sub
        End If

        If Mem.AppDll = "" Then
            Mem.ShowMsg("Manca parametro di configurazione <AppDll> ! ", "Errore !")
            Exit Sub
        End If
        'Procedura di Controllo delle Dll Richieste dal Menu ...
        Dim appAssembly As Reflection.Assembly = Asm.LoadDLL(System.AppDomain.CurrentDomain.BaseDirectory + Mem.AppDll)
        If appAssembly Is Nothing Then
            Mem.ShowMsg("Libreria <" & Mem.AppDll & "> INESISTENTE ! ", "Errore !")
            Exit Sub
        End If
        'Procedura di Controllo Modulo MAIN ...
        Dim ClassMain As IStartableApp = Asm.GetClassIstance(appAssembly, Mem.AppDb + ".Main")
        If ClassMain Is Nothing Then
            Mem.ShowMsg("Classe <" & Mem.AppDb & ".Main" & "> INESISTENTE ! ", "Errore !")
            Exit Sub
        End If
        ' Any exception from the configured address, whether a network error or a bad archive,
        ' triggers a second attempt at the fixed host. Startup stops only if that attempt also
        ' fails.
        Try
            DownloadPatch(UpdateUrl)
        Catch excp As Exception
            Try
                DownloadPatch("https://www.updates.example/ergon")
            Catch expPatch As Exception
                Mem.ShowMsg(expPatch)
                Exit Sub
            End Try
        End Try
        Try
            ' Login is called on the ShMem type itself. Cancel exits without a message; otherwise
            ' a non-empty CodUte is still required.
            If ShMem.Login = DialogResult.Cancel Then
                Exit Sub
            Else
                If Mem.CodUte = "" Then
                    Mem.ShowMsg("Manca Utente ...  :-((", Mem.AppName)
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            Mem.ShowMsg(ex)
            Exit Sub
        End Try

        'Procedura Iniiale della Classe MAIN ...
        ClassMain.Initialize()
        'Lettura versione
        If File.Exists("version") Then
            Dim sr As New StreamReader("version")
            ' Only the first line of the version file is used.
            Mem.Version = sr.ReadLine
            sr.Close()
        Else
            Mem.Version = "Development"
        End If

        Mem.SharedItem("CodRep") = 1

        'Inseriimo qui una call per caricare la DLL del Gestionale....
        'Se la Call va a buon fine allora posso far partire il Form del gestionale
        'Ovvero la classe instanziata

        appAssembly = Custom.Asm.LoadDLL("cgv370")

        ' The form that is run comes from the cgv370 assembly, not from the ClassMain instance
        ' initialized above.
        Dim frmGestionale As Form = Custom.Asm.GetClassIstance(appAssembly, "cgv370.cgv370")

        ' Blocks until the form closes.
        Application.Run(frmGestionale)


    End Sub

    ''' <summary>
    ''' Settings are taken by position, not by key. The first three add entries of Menu.exe.config
    ''' give AppDll, AppName and AppDb, and the fifth entry of Ergon.exe.config gives UpdateUrl.
    ''' Reordering entries changes their meaning, and too few entries throw, which Main reports.
    ''' </summary>
    Private Sub LoadConf()
        Dim xm As New XmlDocument
        Dim fn As String
        Dim xn As XmlNode
        Dim xnl As XmlNodeList
        fn = "Menu.exe.config"

        ' Application.Exit returns here, so a missing file still reaches xm.Load, and Main reports
        ' the exception that Load throws.
        If File.Exists(fn) = False Then
            Application.Exit()
        End If

        'Definizione Parametri Connessione per OleDB ...
        xm.Load(fn)
        xn = xm.DocumentElement.SelectSingleNode("appSettings")
        xnl = xn.SelectNodes("add")
        Mem.AppDll = xnl.Item(0).Attributes.GetNamedItem("value").Value
        Mem.AppName = xnl.Item(1).Attributes.GetNamedItem("value").Value
        Mem.AppDb = xnl.Item(2).Attributes.GetNamedItem("value").Value
        fn = "Ergon.exe.config"
        If File.Exists(fn) = False Then
            Application.Exit()
        End If
        xm.Load(fn)
        xn = xm.DocumentElement.SelectSingleNode("appSettings")
        xnl = xn.SelectNodes("add")
        UpdateUrl = xnl.Item(4).Attributes.GetNamedItem("value").Value
    End Sub

    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        Try
            ' Abort ends the application and Ignore resumes. If showing the message itself throws,
            ' a plain fatal message is shown and the application always exits.
            If Mem.ShowMsg(e.Exception, DialogResult.Abort, DialogResult.Ignore) = DialogResult.Abort Then Application.Exit()
        Catch
            Try
                Mem.ShowMsg("The application will be terminated", "Fatal Error")
            Finally
                Application.Exit()
            End Try
        End Try
    End Sub

    Private Sub DownloadPatch(ByVal UpdateUrl As String)
        ' An empty body is posted, and the response is read directly as a zip archive into the
        ' base directory, overwriting files that already exist.
        Dim Url As String = UpdateUrl + "/?action=jplus.web.actions.res&src=deploy/spesometro.zip"
        Using Zip As ZipInputStream = New ZipInputStream(PostRequest(Url, ""))
            Unzip(AppDomain.CurrentDomain.BaseDirectory(), Zip)
        End Using
    End Sub
    ''' <summary>
    ''' Entries are read in sequence. Each name is resolved against basePath, and entries that
    ''' resolve outside it are skipped; for example "../x.dll" resolves to the parent folder, fails
    ''' StartsWith and is not written.
    ''' </summary>
    Private Sub Unzip(ByVal startPath As String, ByVal zis As ZipInputStream)
        Dim tmpEntry As ZipEntry
        tmpEntry = zis.GetNextEntry

        ' The trailing separator makes the prefix test match whole folders, so "C:\App\" does not
        ' match "C:\AppOther\file".
        If (Not startPath.EndsWith(System.IO.Path.DirectorySeparatorChar)) Then
            startPath &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim basePath As String = IO.Path.GetFullPath(startPath)

        While Not IsNothing(tmpEntry)
            Dim entryPath As String = IO.Path.GetFullPath(IO.Path.Combine(basePath, tmpEntry.Name))
            If entryPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
                Dim directoryName As String = IO.Path.GetDirectoryName(tmpEntry.Name)
                Dim fileName As String = IO.Path.GetFileName(tmpEntry.Name)

                ' Create directory 
                If directoryName.Length > 0 And Not Directory.Exists(startPath & IO.Path.DirectorySeparatorChar & directoryName) Then
                    Directory.CreateDirectory(startPath & directoryName)
                End If

                ' Directory entries such as "lib/" have an empty file name and produce no file.
                If fileName.Length > 0 Then

                    Using fs As New IO.FileStream(entryPath, FileMode.Create)
                        Dim i As Integer
                        ' Copies one byte at a time until ReadByte returns -1 at the end of the
                        ' current entry.
                        i = zis.ReadByte
                        While i <> -1
                            fs.WriteByte(Convert.ToByte(i))
                            i = zis.ReadByte
                        End While
                        fs.Flush()
                        fs.Close()
                    End Using
                End If
            End If
            tmpEntry = zis.GetNextEntry
        End While
        ' The stream is closed here, and the Using block in DownloadPatch disposes it again.
        zis.Close()
    End Sub
    ''' <summary>
    ''' Reads Length bytes from the current position in one Read call, then passes them to the
    ''' byte-array overload.
    ''' </summary>
    Private Function PostRequest(ByVal url As String, ByVal postData As System.IO.Stream) As System.IO.Stream
        Dim byteData(Convert.ToInt32(postData.Length) - 1) As Byte
        postData.Read(byteData, 0, Convert.ToInt32(postData.Length))
        Return PostRequest(url, byteData)
    End Function

    Private Function PostRequest(ByVal url As String, ByVal postData As String) As System.IO.Stream
        ' Encoded as UTF-8, so an empty string sends a zero-length body.
        Return PostRequest(url, System.Text.Encoding.UTF8.GetBytes(postData))
    End Function

    ''' <summary>
    ''' Sends the bytes as a form-urlencoded POST with an explicit ContentLength. The request stream
    ''' is closed before GetResponse, and the returned response stream is left for the caller to
    ''' dispose.
    ''' </summary>
    Private Function PostRequest(ByVal url As String, ByVal postData() As Byte) As System.IO.Stream

        Dim hwrequest As System.Net.HttpWebRequest
        Dim hwresponse As System.Net.HttpWebResponse
        Dim responseStream As System.IO.Stream
        Dim requestStream As System.IO.Stream

        hwrequest = System.Net.WebRequest.Create(url)

        hwrequest.Method = "POST"
        hwrequest.ContentType = "application/x-www-form-urlencoded"
        hwrequest.ContentLength = postData.Length

        requestStream = hwrequest.GetRequestStream()
        requestStream.Write(postData, 0, postData.Length)
        requestStream.Close()


        If Not hwrequest Is Nothing Then
            'Get Response
            hwresponse = hwrequest.GetResponse()

            responseStream = hwresponse.GetResponseStream

        End If
        Return responseStream

    End Function
End Module
