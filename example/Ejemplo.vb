''' <summary>
''' Lists a cash register's receipts with all that the library reads of each, then the company's
''' latest exchange rates. Usage: Ejemplo.exe CODEMPRESA NUMCAJA
''' </summary>
Module Ejemplo
    Sub Main(ByVal args() As String)
        Dim codEmpresa As Long = CLng(args(0))
        Dim cobro As New CobroFacturas

        For Each ingreso As DataRow In cobro.DsRecorrerCodigo(CLng(args(1)), codEmpresa).Tables(0).Rows
            Dim codigo As Long = CLng(ingreso("CODINGRESO"))
            Console.WriteLine("Ingreso " & codigo)
            Mostrar("Moneda", cobro.DsRecorrerDescripcion(codigo, codEmpresa).Tables(0).CreateDataReader())
            Mostrar("Facturas", cobro.DsRecorrerFacturasCobradas(codigo))
            Mostrar("Formas de cobro", cobro.DsRecorrerFormasCobro(codigo))
            Mostrar("Cheques", cobro.DsRecorrerCheque(codigo))
            Mostrar("Tarjetas", cobro.DsRecorrerTarjeta(codigo))
            Mostrar("Notas de credito", cobro.DsRecorrerNotaCredito(codigo))
            Mostrar("Retenciones", cobro.DsRecorrerRetencion(codigo))
        Next
        Mostrar("Cotizaciones", cobro.RecorrerCotizacion(CInt(codEmpresa)))
    End Sub

    ''' <summary>Writes each row's columns as NAME=value, then closes the reader.</summary>
    Sub Mostrar(ByVal titulo As String, ByVal dr As IDataReader)
        Console.WriteLine("  " & titulo)
        If dr Is Nothing Then Return
        Using dr
            While dr.Read()
                Dim columnas As New List(Of String)
                For i As Integer = 0 To dr.FieldCount - 1
                    columnas.Add(dr.GetName(i) & "=" & Convert.ToString(dr(i)))
                Next
                Console.WriteLine("    " & String.Join(" ", columnas))
            End While
        End Using
    End Sub
End Module
