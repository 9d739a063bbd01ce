Option Compare Text

Imports System.IO
Imports System.Net.Dns
Imports System.Net.Sockets
Imports System.Net
Imports System.Xml
Imports System.Data.SQLite
Imports System.Text

''' <summary>
''' Main window of a tool that converts a collection XML export into a temporary SQLite file,
''' indexes thumbnails from a database folder, and then serves both to a phone over TCP. Three
''' BackgroundWorkers do the long jobs: bkgCargaXML builds the SQLite file, bkgCargaDB builds the
''' thumbnail index, and bkgUpdate runs the TCP server. The fields below carry results between these
''' steps, and btnUpdate_Click refuses to start the server until both earlier steps have succeeded.
''' </summary>
Public Class Formulario
    ''' <summary>
    ''' Compared with the text that follows "d" in a client request; any other value is answered
    ''' with ErrWrongUpdater and the server stops.
    ''' </summary>
    Const VERSIONCODE As String = "9"
    Private archivoXML As String
    ''' <summary>
    ''' Always kept with a trailing backslash so that file names such as "Thumbnails.DAT" can be
    ''' appended directly.
    ''' </summary>
    Private carpetaBBDD As String
    ''' <summary>
    ''' Holds the combo's selected index, not a count label: 0 means no cast or crew, 1 to 10 is a
    ''' limit, and 11 means every entry (see leeLista).
    ''' </summary>
    Private cuantosCastCrew As Integer
    ''' <summary>
    ''' Path of the generated SQLite file. An empty string means no usable database exists, and
    ''' btnUpdate_Click checks for that; it is cleared whenever the file is deleted or goes stale.
    ''' </summary>
    Private DBtemporal As String = ""
    ''' <summary>
    ''' Maps a name read from Thumbnails.DAT to the first block number in Thumbnails.BLB. Nothing
    ''' means the thumbnail database has not been loaded, or its load failed.
    ''' </summary>
    Private lista As Dictionary(Of String, UInt32) = Nothing
    ''' <summary>
    ''' Stop flag set by AcceptCallback or btnCancelar_Click and polled by the loop in
    ''' bkgUpdate_DoWork; setting it to True is what ends the server.
    ''' </summary>
    Private Shared terminando As Boolean

    Private Sub Formulario_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Settings are saved and the temporary database is removed only when the user confirms;
        ' otherwise the close is cancelled and all state is kept.
        If MessageBox.Show(My.Resources.AreYouSure, My.Application.Info.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            SaveSetting(My.Application.Info.ProductName, "Configuración", "ArchivoXML", txtArchivoXML.Text)
            SaveSetting(My.Application.Info.ProductName, "Configuración", "CarpetaBBDD", txtCarpetaBBDD.Text)
            ' Stores the combo index rather than the text, so Formulario_Load can restore the
            ' selection with CInt.
            SaveSetting(My.Application.Info.ProductName, "Configuración", "Cuantos", cmbCuantos.SelectedIndex)
            If DBtemporal <> "" Then
                Try
                    ' Errors are ignored because the file may already be gone or locked, and a
                    ' delete failure must not stop the form from closing.
                    File.Delete(DBtemporal)
                Catch
                End Try
            End If
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub Formulario_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Lists the machine's IPv4 addresses in lstIP and skips IPv6 entries.
        Dim ipHost As IPHostEntry = GetHostEntry(GetHostName)
        For Each direccionIP As IPAddress In ipHost.AddressList
            If direccionIP.AddressFamily = AddressFamily.InterNetwork Then
                lstIP.Items.Add(direccionIP.ToString)
            End If
        Next
        ' Builds twelve entries whose positions match the meaning of cuantosCastCrew: 0 is None, 1
        ' to 10 are limits, 11 is All. Index 6 carries the default label, and entries 1 to 9 get
        ' two leading spaces while 10 does not.
        For index As Integer = 0 To 11
            Select Case index
                Case 0
                    cmbCuantos.Items.Add(My.Resources.cmbNone)
                Case 6
                    cmbCuantos.Items.Add("  " + My.Resources.cmbDefault)
                Case 10
                    cmbCuantos.Items.Add(index.ToString)
                Case 11
                    cmbCuantos.Items.Add(My.Resources.cmbAll)
                Case Else
                    cmbCuantos.Items.Add("  " + index.ToString)
            End Select
        Next
        txtArchivoXML.Text = GetSetting(My.Application.Info.ProductName, "Configuración", "ArchivoXML", My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Collection.xml")
        txtCarpetaBBDD.Text = GetSetting(My.Application.Info.ProductName, "Configuración", "CarpetaBBDD", My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\DVD Profiler\Databases\Default")
        ' Default is 6. Setting SelectedIndex raises cmbCuantos_SelectedIndexChanged, which fills
        ' cuantosCastCrew; DBtemporal is still empty here, so no file is deleted.
        cmbCuantos.SelectedIndex = CInt(GetSetting(My.Application.Info.ProductName, "Configuración", "Cuantos", 6))
        archivoXML = txtArchivoXML.Text
        ' The saved folder has no trailing backslash, so one is always added here.
        carpetaBBDD = txtCarpetaBBDD.Text & "\"
        stsStatus.Text = My.Resources.LocateAndLoad
    End Sub

    Private Sub btnArchivoExaminar_Click(sender As Object, e As EventArgs) Handles btnArchivoExaminar.Click
        If txtArchivoXML.Text.LastIndexOf("\") <> -1 Then
            ' Opens the dialog in the folder of the current path by keeping everything up to and
            ' including the last backslash.
            dlgArchivoXML.InitialDirectory = Mid(txtArchivoXML.Text, 1, txtArchivoXML.Text.LastIndexOf("\") + 1)
        End If
        If dlgArchivoXML.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtArchivoXML.Text = dlgArchivoXML.FileName
            archivoXML = txtArchivoXML.Text
            ' A new XML file makes any database built from the old one stale, so that database is
            ' deleted and marked absent.
            If DBtemporal <> "" Then
                Try
                    File.Delete(DBtemporal)
                Catch
                End Try
                DBtemporal = ""
            End If
            stsStatus.Text = My.Resources.LoadXMLFile
        End If
    End Sub

    Private Sub btnCarpetaExaminar_Click(sender As Object, e As EventArgs) Handles btnCarpetaExaminar.Click
        dlgCarpetaBBDD.SelectedPath = txtCarpetaBBDD.Text
        If dlgCarpetaBBDD.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtCarpetaBBDD.Text = dlgCarpetaBBDD.SelectedPath
            carpetaBBDD = txtCarpetaBBDD.Text
            ' SelectedPath can already end in a backslash, for example at a drive root, so one is
            ' added only when it is missing.
            If Not carpetaBBDD.EndsWith("\") Then
                carpetaBBDD += "\"
            End If
            ' The index belongs to the previous folder, so it is dropped. btnUpdate_Click then
            ' asks for the thumbnail database to be loaded again.
            If lista IsNot Nothing Then
                lista.Clear()
                lista = Nothing
            End If
            stsStatus.Text = My.Resources.LoadDDBB
        End If
    End Sub

    Private Sub btnSalir_Click(sender As Object, e As EventArgs) Handles btnSalir.Click
        Me.Close()
    End Sub

    Private Sub btnCargaXML_Click(sender As Object, e As EventArgs) Handles btnCargaXML.Click
        ' Buttons stay disabled until RunWorkerCompleted, so no other job can change DBtemporal or
        ' the settings while the worker runs.
        estadoBotones(False)
        prgProgreso.Visible = True
        bkgCargaXML.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on a worker thread. It parses the XML, writes every /Collection/DVD element as one row
    ''' of table discos inside a single transaction, and leaves DBtemporal pointing at the finished
    ''' file. On any failure the file is deleted and DBtemporal is cleared.
    ''' </summary>
    Private Sub bkgCargaXML_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bkgCargaXML.DoWork
        Dim conn As SQLiteConnection = Nothing
        Dim tra As SQLiteTransaction = Nothing
        Dim cmd As SQLiteCommand
        Dim p_id As New SQLiteParameter, p_mediatypes As New SQLiteParameter, p_upc As New SQLiteParameter, p_collectionnumber As New SQLiteParameter
        Dim p_collectiontype As New SQLiteParameter, p_title As New SQLiteParameter, p_disttrait As New SQLiteParameter, p_originaltitle As New SQLiteParameter
        Dim p_countryoforigin As New SQLiteParameter, p_productionyear As New SQLiteParameter, p_released As New SQLiteParameter, p_runningtime As New SQLiteParameter
        Dim p_rating As New SQLiteParameter, p_ratingdetails As New SQLiteParameter, p_genres As New SQLiteParameter, p_regions As New SQLiteParameter
        Dim p_studios As New SQLiteParameter, p_mediacompanies As New SQLiteParameter, p_video As New SQLiteParameter, p_audio As New SQLiteParameter
        Dim p_subtitles As New SQLiteParameter, p_srp As New SQLiteParameter, p_actors As New SQLiteParameter, p_credits As New SQLiteParameter
        Dim p_overview As New SQLiteParameter, p_eastereggs As New SQLiteParameter, p_discs As New SQLiteParameter, p_sorttitle As New SQLiteParameter
        Dim p_purchaseprice As New SQLiteParameter, p_purchaseplace As New SQLiteParameter, p_purchasedate As New SQLiteParameter, p_receivedasgift As New SQLiteParameter
        Dim p_giftfrom As New SQLiteParameter, p_parent As New SQLiteParameter, p_contents As New SQLiteParameter, p_loaninfo_loaned As New SQLiteParameter
        Dim p_loaninfo_user As New SQLiteParameter, p_notes As New SQLiteParameter
        Dim xmlDoc As XmlDocument
        Dim xmlColDVD As XmlNodeList, xmlDVD As XmlNode

        bkgCargaXML.ReportProgress(0, My.Resources.LoadingXMLFile)
        ' Each load starts from a new temporary file, so the previous one is deleted first.
        If DBtemporal <> "" Then
            Try
                File.Delete(DBtemporal)
            Catch
            End Try
        End If
        Try
            ' GetTempFileName creates an empty file, and SQLite then initialises it as a new
            ' database when the connection opens.
            DBtemporal = Path.GetTempFileName
            xmlDoc = New XmlDocument
            ' With no resolver, external DTDs or entities referenced by the document are not
            ' fetched while loading.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(archivoXML)
            xmlColDVD = xmlDoc.SelectNodes("/Collection/DVD")
            conn = New SQLiteConnection("Data Source=" + DBtemporal + ";Version=3;")
            conn.Open()
            ' Every insert shares one transaction, so a failure part way through leaves no partial
            ' file: the catch block rolls back and deletes it.
            tra = conn.BeginTransaction
            cmd = conn.CreateCommand
            ' android_metadata with a single locale row is the table Android's SQLite helper
            ' expects to find in a database it opens.
            cmd.CommandText = "CREATE TABLE android_metadata (locale TEXT);"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "INSERT INTO android_metadata VALUES ('es_ES');"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE TABLE discos (_id integer primary key autoincrement, id text, mediatypes text, upc text, collectionnumber integer, collectiontype text, title text, disttrait text, originaltitle text, countryoforigin text, productionyear integer, released text, runningtime integer, rating text, ratingdetails text, genres text, regions text, studios text, mediacompanies text, video text, audio text, subtitles text, actors text, credits text, overview text, eastereggs text, discs text, sorttitle text, purchaseprice text, purchaseplace text, purchasedate text, receivedasgift text, srp text, giftfrom text, parent text, contents text, loaninfoloaned text, loaninfouser text, notes text);"
            cmd.ExecuteNonQuery()
            ' The ? placeholders are positional, so the parameters must be added below in exactly
            ' this column order. That order differs from the CREATE TABLE order: srp comes right
            ' after subtitles.
            cmd.CommandText = "INSERT INTO discos (id, mediatypes, upc, collectionnumber, collectiontype, title, disttrait, originaltitle, countryoforigin, productionyear, released, runningtime, rating, ratingdetails, genres, regions, studios, mediacompanies, video, audio, subtitles, srp, actors, credits, overview, eastereggs, discs, sorttitle, purchaseprice, purchaseplace, purchasedate, receivedasgift, giftfrom, parent, contents, loaninfoloaned, loaninfouser, notes) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?);"

            cmd.Parameters.Add(p_id)
            cmd.Parameters.Add(p_mediatypes)
            cmd.Parameters.Add(p_upc)
            cmd.Parameters.Add(p_collectionnumber)
            cmd.Parameters.Add(p_collectiontype)
            cmd.Parameters.Add(p_title)
            cmd.Parameters.Add(p_disttrait)
            cmd.Parameters.Add(p_originaltitle)
            cmd.Parameters.Add(p_countryoforigin)
            cmd.Parameters.Add(p_productionyear)
            cmd.Parameters.Add(p_released)
            cmd.Parameters.Add(p_runningtime)
            cmd.Parameters.Add(p_rating)
            cmd.Parameters.Add(p_ratingdetails)
            cmd.Parameters.Add(p_genres)
            cmd.Parameters.Add(p_regions)
            cmd.Parameters.Add(p_studios)
            cmd.Parameters.Add(p_mediacompanies)
            cmd.Parameters.Add(p_video)
            cmd.Parameters.Add(p_audio)
            cmd.Parameters.Add(p_subtitles)
            cmd.Parameters.Add(p_srp)
            cmd.Parameters.Add(p_actors)
            cmd.Parameters.Add(p_credits)
            cmd.Parameters.Add(p_overview)
            cmd.Parameters.Add(p_eastereggs)
            cmd.Parameters.Add(p_discs)
            cmd.Parameters.Add(p_sorttitle)
            cmd.Parameters.Add(p_purchaseprice)
            cmd.Parameters.Add(p_purchaseplace)
            cmd.Parameters.Add(p_purchasedate)
            cmd.Parameters.Add(p_receivedasgift)
            cmd.Parameters.Add(p_giftfrom)
            cmd.Parameters.Add(p_parent)
            cmd.Parameters.Add(p_contents)
            cmd.Parameters.Add(p_loaninfo_loaned)
            cmd.Parameters.Add(p_loaninfo_user)
            cmd.Parameters.Add(p_notes)
            ' The same command and parameter objects are reused for every row; only the Values
            ' change before each ExecuteNonQuery.
            For index As Integer = 0 To xmlColDVD.Count - 1
                xmlDVD = xmlColDVD.Item(index)
                ' Percentage is index divided by count, times 100; for example, item 5 of 20
                ' reports 25. Reporting happens before the item is processed, so the last item
                ' reports below 100.
                bkgCargaXML.ReportProgress(CInt(index / xmlColDVD.Count * 100), My.Resources.Processing + " " + CInt(index / xmlColDVD.Count * 100).ToString + "% " + leeNodo(xmlDVD, "Title"))
                p_id.Value = leeNodo(xmlDVD, "ID")
                p_mediatypes.Value = leeMediaTypes(xmlDVD)
                p_upc.Value = leeNodo(xmlDVD, "UPC")
                ' Numeric columns receive text; an empty string is stored when the element is
                ' missing.
                p_collectionnumber.Value = leeNodo(xmlDVD, "CollectionNumber")
                p_collectiontype.Value = leeNodo(xmlDVD, "CollectionType")
                p_title.Value = leeNodo(xmlDVD, "Title")
                p_disttrait.Value = leeNodo(xmlDVD, "DistTrait")
                p_originaltitle.Value = leeNodo(xmlDVD, "OriginalTitle")
                p_countryoforigin.Value = leeNodo(xmlDVD, "CountryOfOrigin")
                p_productionyear.Value = leeNodo(xmlDVD, "ProductionYear")
                p_released.Value = leeNodo(xmlDVD, "Released")
                p_runningtime.Value = leeNodo(xmlDVD, "RunningTime")
                p_rating.Value = leeNodo(xmlDVD, "Rating")
                p_ratingdetails.Value = leeNodo(xmlDVD, "RatingDetails")
                p_genres.Value = leeVarios(xmlDVD, "Genres/Genre", ", ")
                p_regions.Value = leeVarios(xmlDVD, "Regions/Region", ", ")
                p_studios.Value = leeVarios(xmlDVD, "Studios/Studio", vbCrLf)
                p_mediacompanies.Value = leeVarios(xmlDVD, "MediaCompanies/MediaCompany", vbCrLf)
                p_video.Value = leeVideo(xmlDVD)
                p_audio.Value = leeAudio(xmlDVD)
                p_subtitles.Value = leeVarios(xmlDVD, "Subtitles/Subtitle", ", ")
                p_srp.Value = leeAttr(xmlDVD, "SRP", "FormattedValue")
                ' Actors and credits are cut to the limit chosen in cmbCuantos, which is why
                ' changing that combo invalidates the database.
                p_actors.Value = leeLista(xmlDVD, "Actors/*")
                p_credits.Value = leeLista(xmlDVD, "Credits/*")
                ' Line breaks become <br>, so the stored overview keeps its paragraphs as HTML
                ' markup.
                p_overview.Value = leeNodo(xmlDVD, "Overview").Replace(vbCrLf, "<br>")
                p_eastereggs.Value = leeNodo(xmlDVD, "EasterEggs")
                p_discs.Value = leeDiscs(xmlDVD)
                p_sorttitle.Value = leeNodo(xmlDVD, "SortTitle")
                p_purchaseprice.Value = leeAttr(xmlDVD, "PurchaseInfo/PurchasePrice", "FormattedValue")
                p_purchaseplace.Value = leeNodo(xmlDVD, "PurchaseInfo/PurchasePlace")
                p_purchasedate.Value = leeNodo(xmlDVD, "PurchaseInfo/PurchaseDate")
                p_receivedasgift.Value = leeNodo(xmlDVD, "PurchaseInfo/ReceivedAsGift")
                ' The giver's name is filled in only when ReceivedAsGift reads "true". First and
                ' last name are joined with a space and trimmed, so a missing part leaves no stray
                ' space.
                p_giftfrom.Value = IIf(p_receivedasgift.Value = "true", Trim(leeAttr(xmlDVD, "PurchaseInfo/GiftFrom", "FirstName") + " " + leeAttr(xmlDVD, "PurchaseInfo/GiftFrom", "LastName")), "")
                p_parent.Value = leeNodo(xmlDVD, "BoxSet/Parent")
                p_contents.Value = leeVarios(xmlDVD, "BoxSet/Contents/Content", vbCrLf)
                p_loaninfo_loaned.Value = leeNodo(xmlDVD, "LoanInfo/Loaned")
                ' Same rule as giftfrom: the borrower's name is kept only when Loaned is "true".
                p_loaninfo_user.Value = IIf(p_loaninfo_loaned.Value = "true", Trim(leeAttr(xmlDVD, "LoanInfo/User", "FirstName") + " " + leeAttr(xmlDVD, "LoanInfo/User", "LastName")), "")
                p_notes.Value = leeNodo(xmlDVD, "Notes")
                cmd.ExecuteNonQuery()
            Next
            tra.Commit()
            conn.Close()
        Catch ex As Exception
            ' tra and conn are Nothing when the failure happened before they were created, for
            ' example in xmlDoc.Load.
            If tra IsNot Nothing Then
                tra.Rollback()
            End If
            If conn IsNot Nothing Then
                conn.Close()
            End If
            Try
                File.Delete(DBtemporal)
            Catch
            End Try
            ' Clearing the path makes btnUpdate_Click report that the XML must be loaded first.
            DBtemporal = ""
            bkgCargaXML.ReportProgress(100, My.Resources.ErrXML + " " + ex.Message)
            Exit Sub
        End Try
        bkgCargaXML.ReportProgress(100, My.Resources.XMLLoadedOk)
    End Sub

    Private Sub bkgCargaXML_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bkgCargaXML.ProgressChanged
        ' Assigns and repaints only when the percentage has changed, avoiding a redundant refresh
        ' for each status message.
        If e.ProgressPercentage <> prgProgreso.Value Then
            prgProgreso.Value = e.ProgressPercentage
            prgProgreso.Refresh()
        End If
        stsStatus.Text = CStr(e.UserState)
        stsStrip.Refresh()
    End Sub

    Private Sub bkgCargaXML_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bkgCargaXML.RunWorkerCompleted
        estadoBotones(True)
        prgProgreso.Visible = False
    End Sub

    Private Sub btnCargaDB_Click(sender As Object, e As EventArgs) Handles btnCargaDB.Click
        estadoBotones(False)
        prgProgreso.Visible = True
        bkgCargaDB.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Fills lista from Thumbnails.DAT on a worker thread. Both Thumbnails.DAT and Thumbnails.BLB
    ''' must exist. On any error lista is set to Nothing, so btnUpdate_Click will ask for the load
    ''' again.
    ''' </summary>
    Private Sub bkgCargaDB_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bkgCargaDB.DoWork
        Dim registro(61) As Byte, leidos As Integer, longitud As Long
        Dim nombre As String, posicion As UInt32, flujo As FileStream

        If lista IsNot Nothing Then
            lista.Clear()
        Else
            lista = New Dictionary(Of String, UInt32)
        End If
        bkgCargaDB.ReportProgress(0, My.Resources.LoadingDDBB)
        ' Or evaluates both File.Exists calls, and a missing file in either case aborts the load.
        If Not File.Exists(carpetaBBDD & "Thumbnails.DAT") Or Not File.Exists(carpetaBBDD & "Thumbnails.BLB") Then
            lista = Nothing
            bkgCargaDB.ReportProgress(100, My.Resources.ErrDDBBNotFound)
            Exit Sub
        End If
        Try
            ' Opening is done separately so that a file held by another program can be reported as
            ' "in use" rather than as a general error.
            flujo = File.OpenRead(carpetaBBDD & "Thumbnails.DAT")
        Catch
            lista = Nothing
            bkgCargaDB.ReportProgress(100, My.Resources.ErrDDBBInUse)
            Exit Sub
        End Try
        Try
            longitud = flujo.Length
            ' Records start at byte 4736. A file of that length or shorter has no records at all.
            If longitud <= 4736 Then
                flujo.Close()
                lista = Nothing
                bkgCargaDB.ReportProgress(100, My.Resources.ErrNoImages)
                Exit Sub
            End If
            flujo.Seek(4736, SeekOrigin.Begin)
            ' Each record is 62 bytes. The name comes from bytes 9 to 30 and the block number is
            ' the UInt32 at byte 51.
            leidos = flujo.Read(registro, 0, 62)
            While leidos <> 0
                nombre = arrayAString(registro)
                posicion = BitConverter.ToUInt32(registro, 51)
                ' The first occurrence of a name wins, and records whose block number is 0 are
                ' skipped, since cargaImagen would read nothing for them.
                If Not lista.ContainsKey(nombre) And posicion <> 0 Then
                    lista.Add(nombre, posicion)
                End If
                ' One byte is read and discarded after each record, so consecutive records are 63
                ' bytes apart.
                leidos = flujo.Read(registro, 0, 1)
                leidos = flujo.Read(registro, 0, 62)
                ' Progress is the file position as a share of the file length; for example,
                ' position 2500 in a 10000-byte file reports 25.
                bkgCargaDB.ReportProgress(CInt(flujo.Position / longitud * 100), My.Resources.Processing + " " + CInt(flujo.Position / longitud * 100).ToString + "%")
            End While
            flujo.Close()
        Catch ex As Exception
            lista = Nothing
            bkgCargaDB.ReportProgress(100, My.Resources.ErrDDBB + " " + ex.Message)
            Exit Sub
        End Try
        bkgCargaDB.ReportProgress(100, My.Resources.DDBBLoadedOk)
    End Sub

    ''' <summary>
    ''' Builds a string from bytes 9 to 30 of a record, converting each byte with Chr and stopping
    ''' at the first zero byte, so a name has at most 22 characters.
    ''' </summary>
    Public Function arrayAString(b() As Byte) As String
        Dim strRetorno As String = "", i As Integer

        For i = 9 To 30
            If b(i) = 0 Then Exit For
            strRetorno += Chr(b(i))
        Next
        Return strRetorno
    End Function

    Private Sub bkgCargaDB_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bkgCargaDB.ProgressChanged
        If e.ProgressPercentage <> prgProgreso.Value Then
            prgProgreso.Value = e.ProgressPercentage
            prgProgreso.Refresh()
        End If
        stsStatus.Text = CStr(e.UserState)
        stsStrip.Refresh()
    End Sub

    Private Sub bkgCargaDB_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bkgCargaDB.RunWorkerCompleted
        estadoBotones(True)
        prgProgreso.Visible = False
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        ' Both earlier steps are required: the temporary SQLite file and the thumbnail index.
        If DBtemporal = "" Then
            stsStatus.Text = My.Resources.LoadXMLBefore
            Exit Sub
        ElseIf lista Is Nothing Then
            stsStatus.Text = My.Resources.LoadDDBBBefore
            Exit Sub
        End If
        estadoBotones(False)
        prgProgreso.Visible = True
        btnCancelar.Visible = True
        bkgUpdate.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Listens on TCP port 15381 on all interfaces and keeps the worker alive until terminando
    ''' becomes True. Each connection is handled by AcceptCallback on a thread-pool thread, and
    ''' stopping the listener ends the pending accept.
    ''' </summary>
    Private Sub bkgUpdate_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bkgUpdate.DoWork
        Dim localEndPoint As New IPEndPoint(IPAddress.Any, 15381)
        Dim listener = New TcpListener(localEndPoint)

        bkgUpdate.ReportProgress(0, My.Resources.ConnectYourPhone)
        terminando = False
        listener.Start()
        ' Only one accept is pending at a time; AcceptCallback arms the next one.
        listener.BeginAcceptSocket(AddressOf AcceptCallback, listener)
        While Not terminando
        End While
        ' Stopping the listener disposes it, so the still-pending accept completes and
        ' EndAcceptSocket throws ObjectDisposedException, which AcceptCallback ignores.
        listener.Stop()
    End Sub

    ''' <summary>
    ''' Handles one request per connection: it reads up to 80 bytes as ASCII, answers, then closes
    ''' the socket. "s" ends the session, "d" followed by VERSIONCODE sends the SQLite file, and "u"
    ''' followed by a name sends that thumbnail. Any other text, or "d" with another version, stops
    ''' the server.
    ''' </summary>
    Sub AcceptCallback(ByVal ar As IAsyncResult)
        Dim strPeticion As String, handler As Socket, bytePeticion() As Byte, retorno As Integer
        Dim listener As TcpListener = CType(ar.AsyncState, TcpListener), streamDatos As MemoryStream, streamImagen As MemoryStream

        Try
            handler = listener.EndAcceptSocket(ar)
            ' The next accept is armed before this request is served, so another connection can be
            ' accepted while this one is still sending.
            listener.BeginAcceptSocket(AddressOf AcceptCallback, listener)
            ReDim bytePeticion(80)
            retorno = handler.Receive(bytePeticion, 80, SocketFlags.None)
            ' A request is answered only while the update worker is running. An empty read means
            ' the client closed the connection without sending anything.
            If retorno <> 0 And bkgUpdate.IsBusy Then
                strPeticion = Encoding.ASCII.GetString(bytePeticion, 0, retorno)
                If strPeticion.Equals("s") Then
                    bkgUpdate.ReportProgress(100, My.Resources.UpdateCompleted)
                    terminando = True
                ElseIf strPeticion.StartsWith("d") And Not strPeticion.Substring(1) = VERSIONCODE Then
                    bkgUpdate.ReportProgress(0, My.Resources.ErrWrongUpdater)
                    terminando = True
                ElseIf strPeticion.Equals("d" + VERSIONCODE) Then
                    streamDatos = cargaDatos()
                    If streamDatos IsNot Nothing Then
                        bkgUpdate.ReportProgress(0, My.Resources.SendingData + My.Resources.PleaseWait)
                        ' The whole file is sent in one Send call, and the end of the data is
                        ' marked only by handler.Close below.
                        handler.Send(streamDatos.ToArray)
                    Else
                        bkgUpdate.ReportProgress(0, My.Resources.ErrSendingData)
                        terminando = True
                    End If
                ElseIf strPeticion.StartsWith("u") Then
                    ' Everything after "u" is the lookup key, used both for lista and for the
                    ' fallback file name.
                    streamImagen = cargaImagen(strPeticion.Substring(1))
                    If streamImagen IsNot Nothing Then
                        bkgUpdate.ReportProgress(0, My.Resources.SendingImage + " " + strPeticion.Substring(1) + My.Resources.PleaseWait)
                        handler.Send(streamImagen.ToArray)
                    Else
                        ' A missing image does not stop the server; the connection is just closed
                        ' with nothing sent.
                        bkgUpdate.ReportProgress(0, My.Resources.Image + " " + strPeticion.Substring(1) + " " + My.Resources.ImageNotFound + My.Resources.PleaseWait)
                    End If
                Else
                    bkgUpdate.ReportProgress(0, My.Resources.ErrSendingData)
                    terminando = True
                End If
            End If
            handler.Close()
        Catch ex As ObjectDisposedException
        Catch ex As SocketException
            If handler IsNot Nothing Then handler.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Copies the whole temporary SQLite file into a MemoryStream in 1024-byte reads. It returns
    ''' Nothing if the file cannot be opened or read.
    ''' </summary>
    Public Function cargaDatos() As MemoryStream
        Dim bufer(1024) As Byte, retorno As MemoryStream = Nothing, tamano As UInt16, flujo As FileStream

        Try
            flujo = File.OpenRead(DBtemporal)
            retorno = New MemoryStream
            tamano = CType(flujo.Read(bufer, 0, 1024), UInt16)
            While tamano <> 0
                retorno.Write(bufer, 0, tamano)
                tamano = CType(flujo.Read(bufer, 0, 1024), UInt16)
            End While
            flujo.Close()
        Catch ex As Exception
            Return Nothing
        End Try
        Return retorno
    End Function

    ''' <summary>
    ''' Returns a thumbnail's bytes. When the key is in lista, it follows a chain of blocks in
    ''' Thumbnails.BLB. Otherwise it reads Images\Thumbnails\&lt;key&gt;f.jpg from the database
    ''' folder. It returns Nothing when the data is missing, truncated or unreadable.
    ''' </summary>
    Public Function cargaImagen(UPC As String) As MemoryStream
        Dim cabecera(17) As Byte, bufer(1005) As Byte, retorno As MemoryStream = Nothing, tamano As UInt16
        Dim flujo As FileStream, longitud As Long, posicion, sigue As UInt32

        Try
            If lista.TryGetValue(UPC, posicion) Then
                flujo = File.OpenRead(carpetaBBDD & "Thumbnails.BLB")
                longitud = flujo.Length
                retorno = New MemoryStream
                While posicion <> 0
                    ' Block n starts at byte 1024*n - 512; for example, block 3 starts at 2560. A
                    ' start at or past the end of the file means the chain is broken.
                    If longitud <= -512 + 1024 * posicion Then
                        flujo.Close()
                        Return Nothing
                    End If
                    flujo.Seek(-512 + 1024 * posicion, SeekOrigin.Begin)
                    ' Each block begins with an 18-byte header. The UInt32 at byte 4 is the next
                    ' block number (0 ends the chain) and the UInt16 at byte 8 is the number of
                    ' payload bytes that follow.
                    If flujo.Read(cabecera, 0, 18) <> 18 Then
                        flujo.Close()
                        Return Nothing
                    End If
                    tamano = BitConverter.ToUInt16(cabecera, 8)
                    sigue = BitConverter.ToUInt32(cabecera, 4)
                    ' A short read means the block is truncated, and the whole image is discarded.
                    If flujo.Read(bufer, 0, tamano) <> tamano Then
                        flujo.Close()
                        Return Nothing
                    End If
                    retorno.Write(bufer, 0, tamano)
                    posicion = sigue
                End While
                flujo.Close()
            Else
                ' Both paths are made absolute, so a key containing ".." or a rooted path that
                ' resolves outside the thumbnail folder is rejected by the prefix test.
                Dim carpetaImagenes As String = Path.GetFullPath(carpetaBBDD & "Images\Thumbnails\")
                Dim rutaImagen As String = Path.GetFullPath(carpetaImagenes & UPC & "f.jpg")
                If Not rutaImagen.StartsWith(carpetaImagenes, StringComparison.OrdinalIgnoreCase) Then
                    Return Nothing
                End If
                flujo = File.OpenRead(rutaImagen)
                retorno = New MemoryStream
                tamano = CType(flujo.Read(bufer, 0, 1006), UInt16)
                While tamano <> 0
                    retorno.Write(bufer, 0, tamano)
                    tamano = CType(flujo.Read(bufer, 0, 1006), UInt16)
                End While
                flujo.Close()
            End If
        Catch ex As Exception
            If flujo IsNot Nothing Then flujo.Close()
            Return Nothing
        End Try
        Return retorno
    End Function

    Private Sub bkgUpdate_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bkgUpdate.ProgressChanged
        ' No percentage is shown for this worker; only the status text is updated.
        stsStatus.Text = CStr(e.UserState)
        stsStrip.Refresh()
    End Sub

    Private Sub bkgUpdate_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bkgUpdate.RunWorkerCompleted
        estadoBotones(True)
        prgProgreso.Visible = False
        btnCancelar.Visible = False
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        bkgUpdate.ReportProgress(0, My.Resources.UpdateCancelled)
        ' Setting the flag ends the wait loop in bkgUpdate_DoWork, which then stops the listener.
        terminando = True
        bkgUpdate.CancelAsync()
    End Sub

    Private Sub cmbCuantos_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCuantos.SelectedIndexChanged
        ' The stored database holds actor and credit lists cut to the previous limit, so it is
        ' deleted and must be rebuilt from the XML.
        cuantosCastCrew = sender.SelectedIndex
        If DBtemporal <> "" Then
            Try
                File.Delete(DBtemporal)
            Catch
            End Try
            DBtemporal = ""
            stsStatus.Text = My.Resources.cmbChanged
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables every control that starts a job or changes its inputs. btnSalir is not
    ''' included, so the form can still be closed while a worker runs.
    ''' </summary>
    Private Sub estadoBotones(estado As Boolean)
        btnArchivoExaminar.Enabled = estado
        btnCargaXML.Enabled = estado
        btnCarpetaExaminar.Enabled = estado
        btnCargaDB.Enabled = estado
        btnUpdate.Enabled = estado
        cmbCuantos.Enabled = estado
    End Sub

    ''' <summary>
    ''' Returns the full InnerText of the first match, including text from child elements, or an
    ''' empty string when nothing matches.
    ''' </summary>
    Private Function leeNodo(nodo As XmlNode, selector As String) As String
        Return If(nodo.SelectSingleNode(selector) Is Nothing, "", nodo.SelectSingleNode(selector).InnerText)
    End Function

    ''' <summary>
    ''' Builds a code of up to three letters in a fixed order, for example "DB" for a disc flagged
    ''' as both DVD and BluRay. Option Compare Text makes the "true" tests case-insensitive.
    ''' </summary>
    Private Function leeMediaTypes(nodo As XmlNode) As String
        Dim mediaTypes = ""

        If leeNodo(nodo, "MediaTypes/DVD") = "true" Then
            mediaTypes += "D"
        End If
        If leeNodo(nodo, "MediaTypes/HDDVD") = "true" Then
            mediaTypes += "H"
        End If
        If leeNodo(nodo, "MediaTypes/BluRay") = "true" Then
            mediaTypes += "B"
        End If
        Return mediaTypes
    End Function

    ''' <summary>
    ''' Assembles one line such as "NTSC 1.85:1 (Anamorphic Widescreen) - Color". The video standard
    ''' appears only for DVD media, and each group is added only when at least one flag in it is
    ''' "true".
    ''' </summary>
    Private Function leeVideo(nodo As XmlNode) As String
        Dim video As String = "", aspectRatio As String
        Dim dimensiones As ArrayList, formatos As ArrayList

        If leeNodo(nodo, "MediaTypes/DVD") = "true" Then video = leeNodo(nodo, "Format/FormatVideoStandard")
        aspectRatio = leeNodo(nodo, "Format/FormatAspectRatio")
        If aspectRatio <> "" Then
            If video <> "" Then video += " "
            video += aspectRatio + ":1"
        End If
        formatos = New ArrayList
        If leeNodo(nodo, "Format/FormatPanAndScan") = "true" Then formatos.Add("Pan & Scan")
        If leeNodo(nodo, "Format/FormatFullFrame") = "true" Then formatos.Add("Full Frame")
        If leeNodo(nodo, "Format/FormatLetterBox") = "true" Then
            ' Letterbox is labelled anamorphic only when the 16X9 flag is also set.
            If leeNodo(nodo, "Format/Format16X9") = "true" Then
                formatos.Add("Anamorphic Widescreen")
            Else
                formatos.Add("Widescreen")
            End If
        End If
        If formatos.Count <> 0 Then
            video += " (" + Join(formatos.ToArray, ", ") + ")"
        End If
        dimensiones = New ArrayList
        If leeNodo(nodo, "Format/Dimensions/Dim2D") = "true" Then dimensiones.Add("2D")
        If leeNodo(nodo, "Format/Dimensions/Dim3DAnaglyph") = "true" Then dimensiones.Add("3D Anaglyph")
        If leeNodo(nodo, "Format/Dimensions/Dim3DBluRay") = "true" Then dimensiones.Add("Blu-ray 3D")
        If dimensiones.Count <> 0 Then
            video += " - " + Join(dimensiones.ToArray, " / ")
        End If
        ' The list is recreated so that the colour flags do not mix with the screen formats
        ' already joined above.
        formatos = New ArrayList
        If leeNodo(nodo, "Format/ColorFormat/ClrColor") = "true" Then formatos.Add("Color")
        If leeNodo(nodo, "Format/ColorFormat/ClrBlackAndWhite") = "true" Then formatos.Add("B&W")
        If leeNodo(nodo, "Format/ColorFormat/ClrColorized") = "true" Then formatos.Add("Colorized")
        If leeNodo(nodo, "Format/ColorFormat/ClrMixed") = "true" Then formatos.Add("Mixed")
        If formatos.Count <> 0 Then
            video += " - " + Join(formatos.ToArray, " / ")
        End If
        Return video
    End Function

    ''' <summary>
    ''' Writes one line per audio track as "content: format channels". Missing parts become empty
    ''' strings, so separators can remain.
    ''' </summary>
    Private Function leeAudio(nodo As XmlNode) As String
        Dim audio As String = "", audioTrack As XmlNode

        For Each audioTrack In nodo.SelectNodes("Audio/AudioTrack")
            If audio <> "" Then audio += vbCrLf
            audio += leeNodo(audioTrack, "AudioContent") + ": " + leeNodo(audioTrack, "AudioFormat") + " " + leeNodo(audioTrack, "AudioChannels")
        Next
        Return audio
    End Function

    ''' <summary>
    ''' Writes one line per disc using side A's description, and adds " + " followed by side B's
    ''' description only when side B is not empty.
    ''' </summary>
    Private Function leeDiscs(nodo As XmlNode) As String
        Dim discs As String = "", disc As XmlNode, discsideB As String

        For Each disc In nodo.SelectNodes("Discs/Disc")
            If discs <> "" Then discs += vbCrLf
            discs += leeNodo(disc, "DescriptionSideA")
            discsideB = leeNodo(disc, "DescriptionSideB")
            If discsideB <> "" Then
                discs += " + " + discsideB
            End If
        Next
        Return discs
    End Function

    ''' <summary>
    ''' Joins the InnerText of every match with the given separator. It returns an empty string when
    ''' nothing matches.
    ''' </summary>
    Private Function leeVarios(nodo As XmlNode, selector As String, separador As String) As String
        Dim varios As String = "", elemento As XmlNode

        For Each elemento In nodo.SelectNodes(selector)
            If varios <> "" Then varios += separador
            varios += elemento.InnerText
        Next
        Return varios
    End Function

    ''' <summary>
    ''' Returns the attribute's text, or an empty string when either the node or the attribute is
    ''' missing.
    ''' </summary>
    Private Function leeAttr(nodo As XmlNode, selector As String, attr As String) As String
        Return If((nodo.SelectSingleNode(selector) Is Nothing) OrElse (nodo.SelectSingleNode(selector).Attributes.GetNamedItem(attr) Is Nothing), "", nodo.SelectSingleNode(selector).Attributes.GetNamedItem(attr).InnerText)
    End Function

    ''' <summary>
    ''' Formats the children matched by the selector one per line as "First Middle Last (role)". The
    ''' role is Role for Actor elements and CreditSubtype for the others. Divider elements print
    ''' their Caption instead. At most cuantosCastCrew children are read, and the value 11 means all
    ''' of them.
    ''' </summary>
    Private Function leeLista(nodo As XmlNode, selector As String) As String
        Dim retorno As String = "", cantidad As Integer, index As Integer
        Dim last As String, first As String, middle As String, role As String

        If cuantosCastCrew = 0 Then
            Return retorno
        End If
        With nodo.SelectNodes(selector)
            If cuantosCastCrew = 11 Then
                cantidad = .Count
            Else
                ' For example, with a limit of 3 and 5 matches, only the first 3 are used.
                ' Dividers count towards the limit.
                cantidad = Math.Min(cuantosCastCrew, .Count)
            End If
            For index = 0 To cantidad - 1
                If index <> 0 Then retorno += vbCrLf
                If .Item(index).Name = "Divider" Then
                    Dim caption As String
                    caption = IIf(.Item(index).Attributes.GetNamedItem("Caption") Is Nothing, "", .Item(index).Attributes.GetNamedItem("Caption").InnerText)
                    ' A second line break places a blank line before each divider caption, except
                    ' at the start.
                    If index <> 0 Then retorno += vbCrLf
                    retorno += caption
                    Continue For
                End If
                first = IIf(.Item(index).Attributes.GetNamedItem("FirstName") Is Nothing, "", .Item(index).Attributes.GetNamedItem("FirstName").InnerText)
                middle = IIf(.Item(index).Attributes.GetNamedItem("MiddleName") Is Nothing, "", .Item(index).Attributes.GetNamedItem("MiddleName").InnerText)
                last = IIf(.Item(index).Attributes.GetNamedItem("LastName") Is Nothing, "", .Item(index).Attributes.GetNamedItem("LastName").InnerText)
                If .Item(index).Name = "Actor" Then
                    role = IIf(.Item(index).Attributes.GetNamedItem("Role") Is Nothing, "", .Item(index).Attributes.GetNamedItem("Role").InnerText)
                Else
                    role = IIf(.Item(index).Attributes.GetNamedItem("CreditSubtype") Is Nothing, "", .Item(index).Attributes.GetNamedItem("CreditSubtype").InnerText)
                End If
                ' The space is always added, so an entry without a first name starts with a space.
                retorno += first + " "
                If middle <> "" Then
                    retorno += middle + " "
                End If
                retorno += last
                If role <> "" Then
                    retorno += " (" + role + ")"
                End If
            Next
        End With
        Return retorno
    End Function
End Class
