''' <summary>
''' Checks each CobroFacturas query against known rows by turning every returned reader, or the
''' first DataSet table's reader, into strings of values joined by "|" through Filas. As an
''' IClassFixture, StandIn is built by xUnit once before these tests and disposed after them, so the
''' "BD" database runs for all of them.
''' </summary>
Public Class CobroFacturasTests
    Implements IClassFixture(Of StandIn)

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own
    ''' CobroFacturas.
    ''' </summary>
    Private ReadOnly cobro As New CobroFacturas

    ''' <summary>Each row's columns joined by "|"; closes the reader.</summary>
    Private Shared Function Filas(ByVal dr As IDataReader) As List(Of String)
        Dim filasLeidas As New List(Of String)
        Using dr
            While dr.Read()
                ' VB sizes arrays by upper bound, so FieldCount - 1 gives one slot per column;
                ' with three columns, indexes 0 to 2.
                Dim valores(dr.FieldCount - 1) As Object
                dr.GetValues(valores)
                ' Invariant culture keeps decimals such as 7300.5 with a point on any machine, and
                ' a DBNull value becomes an empty string between the bars.
                filasLeidas.Add(String.Join("|", valores.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))
            End While
        End Using
        Return filasLeidas
    End Function

    <Fact>
    Public Sub CodigosSoloDeIngresosTipoCeroDeLaCajaYEmpresa()
        ' Register 1 of company 1 yields codes 1 and 2, and register 3 yields none.
        Assert.Equal({"1", "2"}, Filas(cobro.DsRecorrerCodigo(1, 1).Tables(0).CreateDataReader()))
        Assert.Empty(Filas(cobro.DsRecorrerCodigo(3, 1).Tables(0).CreateDataReader()))
    End Sub

    <Fact>
    Public Sub DescripcionConNombresRecortadosCotizacionNulaEnCeroYFecha()
        Assert.Equal({"1|GS|GUARANIES|0|7300.5|05/03/2026"}, Filas(cobro.DsRecorrerDescripcion(1, 1).Tables(0).CreateDataReader()))
        Assert.Empty(Filas(cobro.DsRecorrerDescripcion(1, 2).Tables(0).CreateDataReader()))
    End Sub

    <Fact>
    Public Sub FacturasCobradasConClienteApellidoNombre()
        Assert.Equal({"10|1|FAC|001-001-0000010|1|PEREZ, JUAN|GS|1|1|0|100000|10000|500"}, Filas(cobro.DsRecorrerFacturasCobradas(1)))
    End Sub

    <Fact>
    Public Sub FormasCobroEnOrdenDeCodigo()
        Assert.Equal({"11|1|EFE|2|US|20.5|7300.5|7350", "12|2|RET|1|GS|4500|1|1", "13|3|CHQ|1|GS|50000|1|1",
                      "14|4|TAR|1|GS|10000|1|1", "15|5|NC|1|GS|5000|1|1"}, Filas(cobro.DsRecorrerFormasCobro(1)))
    End Sub

    <Fact>
    Public Sub ChequesTarjetasYNotasDeCredito()
        Assert.Equal({"13|1|BCO|BANCO UNO|123456|0|GOMEZ ANA|30/04/2026"}, Filas(cobro.DsRecorrerCheque(1)))
        Assert.Equal({"14|1|VISA|4111"}, Filas(cobro.DsRecorrerTarjeta(1)))
        Assert.Equal({"15|NC-9|0"}, Filas(cobro.DsRecorrerNotaCredito(1)))
    End Sub

    <Fact>
    Public Sub RetencionesSoloDeFormasRET()
        Assert.Equal({"12|0007|04/03/2026"}, Filas(cobro.DsRecorrerRetencion(1)))
    End Sub

    <Fact>
    Public Sub CotizacionSoloLaUltimaDeCadaMonedaDeLaEmpresa()
        Dim cotizaciones As List(Of String) = Filas(cobro.RecorrerCotizacion(1))
        ' Sorting first makes the comparison independent of the order in which the query returns
        ' its rows.
        cotizaciones.Sort()
        Assert.Equal({"DOLARES|7250|7350.5|05/03/2026", "GUARANIES|1|0|05/03/2026"}, cotizaciones)
    End Sub

    <Fact>
    Public Sub UnIngresoSinFilasDaLectoresVacios()
        ' Filas would fail at Read on Nothing, so these asserts also require each method to return
        ' an empty reader rather than Nothing.
        Assert.Empty(Filas(cobro.DsRecorrerFacturasCobradas(99)))
        Assert.Empty(Filas(cobro.DsRecorrerFormasCobro(99)))
        Assert.Empty(Filas(cobro.DsRecorrerCheque(99)))
        Assert.Empty(Filas(cobro.DsRecorrerTarjeta(99)))
        Assert.Empty(Filas(cobro.DsRecorrerNotaCredito(99)))
        Assert.Empty(Filas(cobro.DsRecorrerRetencion(99)))
    End Sub
End Class
