Imports System.Data.SQLite
Imports System.Net.Sockets
Imports System.Threading

Public Class PruebasFormulario
    ''' <summary>
    ''' Registry-style settings are stored under the product name of the assembly that holds
    ''' Formulario. Values that Abre saves here show up in a new form, so the form reads its
    ''' settings from this same place.
    ''' </summary>
    Private Shared ReadOnly producto As String = New ApplicationServices.AssemblyInfo(GetType(Formulario).Assembly).ProductName

    ' Mono's forms post every event to the thread that made the first control: all tests run on that one thread.
    Private Shared ReadOnly trabajos As New Concurrent.BlockingCollection(Of Action)

    ''' <summary>
    ''' One worker thread takes queued actions in order, forever. It is a background thread so it
    ''' never keeps the test process alive, and it is STA as Windows Forms requires.
    ''' </summary>
    Shared Sub New()
        Dim hiloUI As New Thread(Sub()
                                     For Each trabajo In trabajos.GetConsumingEnumerable
                                         trabajo()
                                     Next
                                 End Sub)
        hiloUI.IsBackground = True
        hiloUI.SetApartmentState(ApartmentState.STA)
        hiloUI.Start()
    End Sub

    ''' <summary>
    ''' Runs an action on the shared UI thread and blocks the caller until it ends. Only one action
    ''' runs at a time, so tests that touch forms never overlap.
    ''' </summary>
    Private Shared Sub EnHiloUI(accion As Action)
        Dim fallo As Exception = Nothing, hecho As New ManualResetEventSlim
        ' Any exception is caught on the UI thread and handed back, including a failed Assert or
        ' an Espera timeout. Catching it also keeps the consumer loop alive for later tests.
        trabajos.Add(Sub()
                         Try
                             accion()
                         Catch ex As Exception
                             fallo = ex
                         End Try
                         hecho.Set()
                     End Sub)
        hecho.Wait()
        ' The exception is rethrown through ToString so the UI thread's stack trace survives in
        ' the test report.
        If fallo IsNot Nothing Then Throw New Exception(fallo.ToString)
    End Sub

    ''' <summary>
    ''' The settings must be written before the form is built, because the form takes its paths and
    ''' its count from them. Settings persist between tests, so each test sets all three.
    ''' </summary>
    Private Shared Function Abre(archivoXML As String, carpetaBBDD As String, Optional cuantos As Integer = 6) As Formulario
        SaveSetting(producto, "Configuración", "ArchivoXML", archivoXML)
        SaveSetting(producto, "Configuración", "CarpetaBBDD", carpetaBBDD)
        SaveSetting(producto, "Configuración", "Cuantos", cuantos.ToString)
        Dim formulario As New Formulario
        formulario.Show()
        Return formulario
    End Function

    ''' <summary>
    ''' This runs on the UI thread itself, so it must pump messages with DoEvents. Otherwise the
    ''' form's posted events would never arrive and the condition would never change.
    ''' </summary>
    Private Shared Sub Espera(condicion As Func(Of Boolean))
        Dim limite = Date.Now.AddSeconds(30)
        Do Until condicion()
            ' Past 30 seconds the assertion throws, and EnHiloUI reports it as the test's failure.
            Assert.True(Date.Now < limite, "timed out")
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ' Presses a button and pumps events until its work ends and the buttons come back.
    Private Shared Sub Pulsa(formulario As Formulario, boton As Button)
        boton.PerformClick()
        ' Being enabled again is the signal that the work has ended.
        Espera(Function() formulario.btnCargaXML.Enabled)
    End Sub

    Private Shared Function NuevaCarpeta() As String
        ' Each call gets a fresh random folder, so tests never see each other's files.
        Dim carpeta = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    Private Shared Function EscribeXML(carpeta As String) As String
        ' The first disc covers each field the tests check: two media flags set, letterbox and
        ' 16:9, an audio track, a divider between actors, empty middle names and roles, a director
        ' credit, a gift and a loan. The second disc has 12 actors so the count limit can be
        ' tested.
        Dim coleccion = <Collection>
                            <DVD>
                                <ID>0001</ID><Title>Uno</Title>
                                <MediaTypes><DVD>true</DVD><HDDVD>false</HDDVD><BluRay>true</BluRay></MediaTypes>
                                <Format><FormatVideoStandard>PAL</FormatVideoStandard><FormatAspectRatio>1.85</FormatAspectRatio>
                                    <FormatLetterBox>true</FormatLetterBox><Format16X9>true</Format16X9></Format>
                                <Audio><AudioTrack><AudioContent>English</AudioContent><AudioFormat>Dolby Digital</AudioFormat><AudioChannels>5.1</AudioChannels></AudioTrack></Audio>
                                <Actors>
                                    <Actor FirstName="Ana" MiddleName="M" LastName="Ruiz" Role="Eva"/>
                                    <Divider Caption="Extras"/>
                                    <Actor FirstName="Luis" MiddleName="" LastName="Gil" Role=""/>
                                </Actors>
                                <Credits><Credit FirstName="Pedro" MiddleName="" LastName="Sanz" CreditSubtype="Director"/></Credits>
                                <PurchaseInfo><ReceivedAsGift>true</ReceivedAsGift><GiftFrom FirstName="Rosa" LastName="Paz"/></PurchaseInfo>
                                <LoanInfo><Loaned>true</Loaned><User FirstName="Juan" LastName="Vera"/></LoanInfo>
                            </DVD>
                            <DVD><ID>0002</ID><Title>Dos</Title>
                                <Actors><%= From i In Enumerable.Range(1, 12) Select <Actor FirstName="Actor" MiddleName="" LastName=<%= i %> Role=""/> %></Actors>
                            </DVD>
                        </Collection>
        Dim archivo = Path.Combine(carpeta, "Collection.xml")
        coleccion.Save(archivo)
        Return archivo
    End Function

    ' Thumbnails.DAT: records of 62 bytes and one more after the header, the id at 9 and the first block at 51.
    ' Thumbnails.BLB: blocks at 1024 * n - 512, the next block at 4, the length at 8 and the data after 18 bytes.
    Private Shared Function EscribeBBDD(carpeta As String) As String
        ' The 1500-byte image is larger than one block's data area, so it must span two blocks.
        Dim bytes = Imagen()
        ' The layout is 4736 bytes and then two records 63 bytes apart: 4736 + 126 = 4862 bytes.
        Dim dat(4736 + 63 * 2 - 1) As Byte
        Text.Encoding.ASCII.GetBytes("0001").CopyTo(dat, 4736 + 9)
        ' Record 0001 points at block 1, which by the layout comment lies at 1024 * 1 - 512 = 512.
        BitConverter.GetBytes(1UI).CopyTo(dat, 4736 + 51)
        ' Record 0002 gets only its id, so it has no block to read.
        Text.Encoding.ASCII.GetBytes("0002").CopyTo(dat, 4736 + 63 + 9)
        File.WriteAllBytes(Path.Combine(carpeta, "Thumbnails.DAT"), dat)
        Dim blb(2047) As Byte
        ' Block 1 chains to block 2, at 1024 * 2 - 512 = 1536.
        BitConverter.GetBytes(2UI).CopyTo(blb, 512 + 4)
        BitConverter.GetBytes(CUShort(1006)).CopyTo(blb, 512 + 8)
        ' Block 1 carries 1006 bytes from 512 + 18 = 530, which fills it up to 1536 exactly.
        Array.Copy(bytes, 0, blb, 512 + 18, 1006)
        ' Block 2 carries the other 1500 - 1006 = 494 bytes.
        BitConverter.GetBytes(CUShort(bytes.Length - 1006)).CopyTo(blb, 1536 + 8)
        Array.Copy(bytes, 1006, blb, 1536 + 18, bytes.Length - 1006)
        File.WriteAllBytes(Path.Combine(carpeta, "Thumbnails.BLB"), blb)
        Return carpeta
    End Function

    Private Shared Function Imagen() As Byte()
        ' The values are i Mod 251, from 0 to 250, so they always fit in a byte. Because 251 does
        ' not divide 1006, a block swap or an offset slip would change the bytes.
        Dim bytes(1499) As Byte
        For i = 0 To bytes.Length - 1
            bytes(i) = CByte(i Mod 251)
        Next
        Return bytes
    End Function

    Private Shared Function Discos(datos As Byte()) As DataTable
        ' SQLite opens files, so the bytes from the form or the server are written to a temporary
        ' file first.
        Dim archivo = Path.GetTempFileName
        File.WriteAllBytes(archivo, datos)
        Dim tabla As New DataTable
        Using conexion As New SQLiteConnection("Data Source=" + archivo + ";Version=3;")
            conexion.Open()
            ' Ordering by _id makes Rows(0) and Rows(1) the discs in the XML order the tests
            ' expect.
            Using adaptador As New SQLiteDataAdapter("SELECT * FROM discos ORDER BY _id", conexion)
                adaptador.Fill(tabla)
            End Using
            Using orden As New SQLiteCommand("SELECT locale FROM android_metadata", conexion)
                ' Every database the tests produce must also carry an android_metadata table whose
                ' locale is es_ES.
                Assert.Equal("es_ES", orden.ExecuteScalar)
            End Using
        End Using
        File.Delete(archivo)
        Return tabla
    End Function

    ' Plays the phone: one connection a request, read until the server closes it.
    Private Shared Function Pide(peticion As String) As Byte()
        ' The form may not be listening yet. A refused connection is retried every 100 ms, up to
        ' 50 times, about 5 seconds in all.
        For intento = 1 To 50
            Try
                Using cliente As New TcpClient("127.0.0.1", 15381), flujo = cliente.GetStream, respuesta As New MemoryStream
                    Dim bytes = Text.Encoding.ASCII.GetBytes(peticion)
                    flujo.Write(bytes, 0, bytes.Length)
                    ' The reply ends when the server closes the connection, so an empty array
                    ' means it closed without sending anything.
                    flujo.CopyTo(respuesta)
                    Return respuesta.ToArray
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Throw New Exception("the server does not answer")
    End Function

    <Fact>
    Public Sub Arranque()
        ' Stored settings are removed so the form shows its defaults. The check avoids calling
        ' DeleteSetting when nothing is stored.
        If GetSetting(producto, "Configuración", "Cuantos") <> "" Then DeleteSetting(producto)
        EnHiloUI(Sub()
                      Using formulario As New Formulario
                          formulario.Show()
                          ' There are 12 choices and the default is index 6, which is also the
                          ' default of Abre's cuantos.
                          Assert.Equal(12, formulario.cmbCuantos.Items.Count)
                          Assert.Equal(6, formulario.cmbCuantos.SelectedIndex)
                          Assert.EndsWith("Collection.xml", formulario.txtArchivoXML.Text)
                          Assert.Equal(Textos.LocateAndLoad, formulario.stsStatus.Text)
                      End Using
                      ' The values Abre saves must come back as the form's choices.
                      Using formulario = Abre("/tmp/Coleccion.xml", "/tmp/BBDD", 3)
                          Assert.Equal(3, formulario.cmbCuantos.SelectedIndex)
                          Assert.Equal("/tmp/Coleccion.xml", formulario.txtArchivoXML.Text)
                          Assert.Equal("/tmp/BBDD", formulario.txtCarpetaBBDD.Text)
                      End Using
                  End Sub)
    End Sub

    <Fact>
    Public Sub CargaXML()
        Dim carpeta = NuevaCarpeta()
        EnHiloUI(Sub()
                      Using formulario = Abre(EscribeXML(carpeta), carpeta)
                          Pulsa(formulario, formulario.btnCargaXML)
                          Assert.Equal(Textos.XMLLoadedOk, formulario.stsStatus.Text)
                          Dim tabla = Discos(formulario.cargaDatos.ToArray)
                          Assert.Equal(2, tabla.Rows.Count)
                          Dim uno = tabla.Rows(0)
                          Assert.Equal("0001", uno("id"))
                          ' DVD and BluRay are true and HDDVD is false, which gives "DB".
                          Assert.Equal("DB", uno("mediatypes"))
                          ' Letterbox and 16:9 both true give the "(Anamorphic Widescreen)" suffix
                          ' after "1.85:1".
                          Assert.Equal("PAL 1.85:1 (Anamorphic Widescreen)", uno("video"))
                          Assert.Equal("English: Dolby Digital 5.1", uno("audio"))
                          ' The divider becomes a blank line followed by its caption. An empty
                          ' middle name and an empty role leave no extra space and no brackets.
                          Assert.Equal("Ana M Ruiz (Eva)" + vbCrLf + vbCrLf + "Extras" + vbCrLf + "Luis Gil", uno("actors"))
                          Assert.Equal("Pedro Sanz (Director)", uno("credits"))
                          Assert.Equal("Rosa Paz", uno("giftfrom"))
                          Assert.Equal("Juan Vera", uno("loaninfouser"))
                          Assert.Equal("Dos", tabla.Rows(1)("title"))
                      End Using
                      Dim noXML = Path.Combine(carpeta, "Collection.xml")
                      File.WriteAllText(noXML, "no XML")
                      ' The expected message comes from loading the same bad file with
                      ' XmlDocument, so the status text can be compared exactly.
                      Dim mensaje = Assert.Throws(Of Xml.XmlException)(Sub() Call New Xml.XmlDocument().Load(noXML)).Message
                      Using formulario = Abre(noXML, carpeta)
                          Pulsa(formulario, formulario.btnCargaXML)
                          Assert.Equal(Textos.ErrXML + " " + mensaje, formulario.stsStatus.Text)
                          ' A failed load leaves no data behind.
                          Assert.Null(formulario.cargaDatos)
                      End Using
                  End Sub)
    End Sub

    <Fact>
    Public Sub CuantosCastCrew()
        Dim carpeta = NuevaCarpeta()
        ' The count applies when the XML loads, so each call picks a count and reloads before it
        ' reads the actors.
        Dim actores = Function(formulario As Formulario, cuantos As Integer, disco As Integer) As String
                          formulario.cmbCuantos.SelectedIndex = cuantos
                          Pulsa(formulario, formulario.btnCargaXML)
                          Return Discos(formulario.cargaDatos.ToArray).Rows(disco)("actors")
                      End Function
        EnHiloUI(Sub()
                      Using formulario = Abre(EscribeXML(carpeta), carpeta)
                          ' Index 0 keeps no cast at all.
                          Assert.Equal("", actores(formulario, 0, 0))
                          ' Index 2 keeps the first actor and the divider with its caption, and
                          ' drops Luis Gil.
                          Assert.Equal("Ana M Ruiz (Eva)" + vbCrLf + vbCrLf + "Extras", actores(formulario, 2, 0))
                          Assert.Equal(12, Split(actores(formulario, 11, 1), vbCrLf).Length) ' All keeps more than the largest number, 10
                          ' Changing the count after a load throws the loaded data away, so the
                          ' XML has to be loaded again.
                          formulario.cmbCuantos.SelectedIndex = 1
                          Assert.Equal(Textos.cmbChanged, formulario.stsStatus.Text)
                          Assert.Null(formulario.cargaDatos)
                      End Using
                  End Sub)
    End Sub

    <Fact>
    Public Sub CargaBBDD()
        ' The XML path stays empty because loading the database does not need it.
        Dim carpeta = EscribeBBDD(NuevaCarpeta())
        EnHiloUI(Sub()
                      Using formulario = Abre("", carpeta)
                          Pulsa(formulario, formulario.btnCargaDB)
                          Assert.Equal(Textos.DDBBLoadedOk, formulario.stsStatus.Text)
                          ' The image read for 0001 is the two blocks put back together: 1006 +
                          ' 494 bytes, equal to Imagen.
                          Assert.Equal(Imagen, formulario.cargaImagen("0001").ToArray)
                      End Using
                      Using formulario = Abre("", NuevaCarpeta())
                          Pulsa(formulario, formulario.btnCargaDB)
                          Assert.Equal(Textos.ErrDDBBNotFound, formulario.stsStatus.Text)
                      End Using
                      Dim vacia = EscribeBBDD(NuevaCarpeta())
                      ' A file of exactly 4736 bytes has no records after them, which is the
                      ' no-images case.
                      File.WriteAllBytes(Path.Combine(vacia, "Thumbnails.DAT"), New Byte(4735) {})
                      Using formulario = Abre("", vacia)
                          Pulsa(formulario, formulario.btnCargaDB)
                          Assert.Equal(Textos.ErrNoImages, formulario.stsStatus.Text)
                      End Using
                  End Sub)
    End Sub

    <Fact>
    Public Sub ActualizaTelefono()
        Dim carpeta = EscribeBBDD(NuevaCarpeta())
        Directory.CreateDirectory(Path.Combine(carpeta, "Images", "Thumbnails"))
        ' This file is the only image source for 0002, since its record has no block.
        File.WriteAllBytes(Path.Combine(carpeta, "Images", "Thumbnails", "0002f.jpg"), {1, 2, 3})
        EnHiloUI(Sub()
                      Using formulario = Abre(EscribeXML(carpeta), carpeta)
                          ' Update checks first that the XML is loaded, and then that the database
                          ' is loaded.
                          Pulsa(formulario, formulario.btnUpdate)
                          Assert.Equal(Textos.LoadXMLBefore, formulario.stsStatus.Text)
                          Pulsa(formulario, formulario.btnCargaXML)
                          Pulsa(formulario, formulario.btnUpdate)
                          Assert.Equal(Textos.LoadDDBBBefore, formulario.stsStatus.Text)
                          Pulsa(formulario, formulario.btnCargaDB)
                          ' Pulsa is not used here because the update keeps serving requests until
                          ' the session ends.
                          formulario.btnUpdate.PerformClick()
                          Assert.Equal(2, Discos(Pide("d9")).Rows.Count)
                          Assert.Equal(Imagen, Pide("u0001"))
                          Assert.Equal({CByte(1), CByte(2), CByte(3)}, Pide("u0002")) ' its record has no block: the image comes from the folder
                          ' An unknown id gets an empty reply, and the status then reports the
                          ' missing image.
                          Assert.Empty(Pide("u0003"))
                          Espera(Function() formulario.stsStatus.Text.Contains(Textos.ImageNotFound))
                          ' "d8" differs from "d9" only in its suffix. It gets an empty reply and
                          ' ends the session with ErrWrongUpdater.
                          Assert.Empty(Pide("d8"))
                          Espera(Function() formulario.btnUpdate.Enabled)
                          Assert.Equal(Textos.ErrWrongUpdater, formulario.stsStatus.Text)
                          formulario.btnUpdate.PerformClick()
                          ' A new session started with "s" ends with UpdateCompleted.
                          Assert.Empty(Pide("s"))
                          Espera(Function() formulario.btnUpdate.Enabled)
                          Assert.Equal(Textos.UpdateCompleted, formulario.stsStatus.Text)
                          ' A separate listener on a free port lets the test hand AcceptCallback a
                          ' connection of its own making.
                          Dim oyente As New TcpListener(Net.IPAddress.Loopback, 0)
                          oyente.Start()
                          Dim aceptada = oyente.BeginAcceptSocket(Nothing, oyente)
                          Dim cortada As New TcpClient("127.0.0.1", CType(oyente.LocalEndpoint, Net.IPEndPoint).Port) ' the phone drops the connection
                          ' A zero linger makes Close reset the connection, as a phone that drops
                          ' out would.
                          cortada.LingerState = New LingerOption(True, 0)
                          cortada.Client.Close()
                          aceptada.AsyncWaitHandle.WaitOne()
                          ' The callback gets the reset connection directly. The test passes only
                          ' if the callback does not throw.
                          formulario.AcceptCallback(aceptada)
                          oyente.Stop()
                      End Using
                  End Sub)
    End Sub

    <Fact>
    Public Sub Cancela()
        Dim carpeta = EscribeBBDD(NuevaCarpeta())
        EnHiloUI(Sub()
                      Using formulario = Abre(EscribeXML(carpeta), carpeta)
                          Pulsa(formulario, formulario.btnCargaXML)
                          Pulsa(formulario, formulario.btnCargaDB)
                          formulario.btnUpdate.PerformClick()
                          ' A served request proves the server is up before Cancel is pressed.
                          Pide("u0001")
                          formulario.btnCancelar.PerformClick()
                          Espera(Function() formulario.btnUpdate.Enabled)
                          Assert.Equal(Textos.UpdateCancelled, formulario.stsStatus.Text)
                          Assert.False(formulario.btnCancelar.Visible)
                          ' After cancelling, nothing listens on 15381 any more, so connecting
                          ' there fails.
                          Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", 15381))
                      End Using
                  End Sub)
    End Sub
End Class
