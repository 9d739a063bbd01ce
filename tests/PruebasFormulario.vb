Imports System.Threading

Public Class PruebasFormulario
    Private Shared ReadOnly producto As String = New ApplicationServices.AssemblyInfo(GetType(Formulario).Assembly).ProductName

    ' Runs the test on a thread of its own, so that the form installs its own synchronization context.
    Private Shared Sub EnHiloSTA(accion As Action)
        Dim fallo As Exception = Nothing
        Dim hilo As New Thread(Sub()
                                   Try
                                       accion()
                                   Catch ex As Exception
                                       fallo = ex
                                   End Try
                               End Sub)
        hilo.SetApartmentState(ApartmentState.STA)
        hilo.Start()
        hilo.Join()
        If fallo IsNot Nothing Then Throw New Exception(fallo.ToString)
    End Sub

    Private Shared Function Abre(archivoXML As String, carpetaBBDD As String, Optional cuantos As Integer = 6) As Formulario
        SaveSetting(producto, "Configuración", "ArchivoXML", archivoXML)
        SaveSetting(producto, "Configuración", "CarpetaBBDD", carpetaBBDD)
        SaveSetting(producto, "Configuración", "Cuantos", cuantos.ToString)
        Dim formulario As New Formulario
        formulario.Show()
        Return formulario
    End Function

    <Fact>
    Public Sub Arranque()
        If GetSetting(producto, "Configuración", "Cuantos") <> "" Then DeleteSetting(producto)
        EnHiloSTA(Sub()
                      Using formulario As New Formulario
                          formulario.Show()
                          Assert.Equal(12, formulario.cmbCuantos.Items.Count)
                          Assert.Equal(6, formulario.cmbCuantos.SelectedIndex)
                          Assert.EndsWith("Collection.xml", formulario.txtArchivoXML.Text)
                          Assert.Equal(Textos.LocateAndLoad, formulario.stsStatus.Text)
                      End Using
                      Using formulario = Abre("/tmp/Coleccion.xml", "/tmp/BBDD", 3)
                          Assert.Equal(3, formulario.cmbCuantos.SelectedIndex)
                          Assert.Equal("/tmp/Coleccion.xml", formulario.txtArchivoXML.Text)
                          Assert.Equal("/tmp/BBDD", formulario.txtCarpetaBBDD.Text)
                      End Using
                  End Sub)
    End Sub
End Class
