' Reads collection (cobro) records from SQL Server for invoice payment screens: the income codes
' of a cash register, then, for one income code, its currency and rates, the invoices it settled,
' and its payment forms with their cheque, card, credit-note and retention details, plus the
' latest exchange rates per currency. Every query is built by joining numeric arguments into the
' SQL text and runs on a connection from ser.Abrir. The DataSet methods close that connection
' themselves, while the reader methods hand it to the returned reader. Calls on one instance reuse
' the sql, cnn, da and ds fields, so each call overwrites what the previous one left there.
Imports System.Data.SqlClient

Public Class CobroFacturas
    Dim ser As New BD.ABD
    Dim auditoria As New SentAuditoria.Auditoria
    Dim funcion As New Funcion.Funcion
    Dim max As New Funcion.Funcion
    Dim sql As String
    Dim myTrans As SqlTransaction
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim strFecha As String
    ''' <summary>
    ''' Paraguayan Spanish culture, created with user overrides of the regional settings allowed.
    ''' </summary>
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha, b As Date
    Dim strCotizacion1, strCotizacion2, strImporte As String

    ''' <summary>
    ''' Queries WMI for IP-enabled network adapters and returns the MacAddress of the first one that
    ''' reports a value. Adapters with a Nothing address are skipped, and an empty string comes back
    ''' when no adapter has one.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        Dim query As String
        Dim mc As System.Management.ManagementObjectCollection
        Dim mo As System.Management.ManagementObject
        Dim macAddress As String
        query = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"

        Using mos As New System.Management.ManagementObjectSearcher(query)
            mc = mos.Get()

            For Each mo In mc
                macAddress = CStr(mo("MacAddress"))
                If macAddress IsNot Nothing Then
                    Return macAddress
                End If
            Next
        End Using

        Return ""
    End Function

    ''' <summary>
    ''' Returns a DataSet with one table of CODINGRESO values for the given company and cash
    ''' register, restricted to TIPOINGRESO = 0. When nothing matches, the table is empty rather
    ''' than missing.
    ''' </summary>
    Function DsRecorrerCodigo(ByVal numcaja As Long, ByVal codEmpresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT CODINGRESO AS CODINGRESO FROM CAJAINGRESOS WHERE CODEMPRESA = " & codEmpresa & " AND NUMCAJA = " & numcaja & "  AND TIPOINGRESO = 0"

        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        ' There is no Catch here, so a Fill error propagates to the caller instead of showing a
        ' message box.
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Fetches currency and rate data for one income. The inner join with MONEDA drops an income
    ''' whose currency row is missing. Null rates come back as 0, and the date is text in style 103
    ''' (dd/mm/yyyy).
    ''' </summary>
    Function DsRecorrerDescripcion(ByVal CodigoIngreso As Long, ByVal codEmpresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT I.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(I.COTIZACION1, 0) AS COTIZACION1, ISNULL(I.COTIZACION2, 0) " &
            "AS COTIZACION2, CONVERT(VARCHAR(10), I.FECINGRESO, 103) AS FECHAINGRESO FROM CAJAINGRESOS I INNER JOIN MONEDA M ON I.CODMONEDA = M.CODMONEDA WHERE " &
            "I.CODINGRESO = " & CodigoIngreso & " AND I.CODEMPRESA = " & codEmpresa & ""

        Try
            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lists the invoices settled by one income, with document type, client "APELLIDO, NOMBRE",
    ''' currency, rates and totals. Because every join is inner, an invoice without a matching
    ''' client, currency or document-type row is left out.
    ''' </summary>
    Function DsRecorrerFacturasCobradas(ByVal CodigoIngreso As Long) As SqlDataReader
        Dim dr As SqlDataReader
        Dim cmd As New SqlCommand

        sql = ""
        sql = "SELECT FC.CODVENTA AS CODVENTA, V.CODCOMPROBANTE AS CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(V.NUMVENTA) AS NUMVENTA, V.CODCLIENTE " &
            "AS CODCLIENTE, (RTRIM(CL.APELLIDO) + ', ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(M.NUMMONEDA) AS MONEDA, V.COTIZACION1 AS COTIZACION1, V.COTIZACION2 AS " &
            "COTIZACION2, V.TOTALEXENTA AS TOTALEXENTA, V.TOTALGRAVADA AS TOTALGRAVADA, V.TOTALIVA AS TOTALIVA, V.TOTALDESCUENTO AS TOTALDESCUENTO FROM " &
            "CAJAFACTURASCOBRADAS FC INNER JOIN VENTAS V ON FC.CODVENTA = V.CODVENTA INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA INNER JOIN CLIENTES CL ON " &
            "V.CODCLIENTE = CL.CODCLIENTE INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE WHERE FC.CODINGRESO = " & CodigoIngreso & ""

        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' The reader is returned open; the caller owns it and must close the reader, which also
            ' closes cnn. On any error cnn is closed, a message box is shown and Nothing is
            ' returned, so callers must check for Nothing.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the payment forms of one income ordered by CODFORMACOBRO. The cheque, card,
    ''' credit-note and retention readers use the same ordering, so their rows can be matched to
    ''' these forms by that key. It follows the same reader-ownership and Nothing-on-error rules as
    ''' DsRecorrerFacturasCobradas.
    ''' </summary>
    Function DsRecorrerFormasCobro(ByVal CodigoIngreso As Long) As SqlDataReader
        Dim dr As SqlDataReader
        Dim cmd As New SqlCommand

        sql = ""
        sql = "SELECT FC.CODFORMACOBRO AS CODFORMACOBRO, FC.CODFORCOBRO AS CODFORCOBRO, RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, FC.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) " &
            "AS MONEDA, FC.IMPORTE AS IMPORTEFORMACOBRO, COTIZACION1 AS COTIZACION1, COTIZACION2 AS COTIZACION2 FROM CAJAFORMACOBRO FC INNER JOIN " &
            "TIPOFORMACOBRO TF ON FC.CODFORCOBRO = TF.CODFORCOBRO INNER JOIN MONEDA M ON FC.CODMONEDA = M.CODMONEDA WHERE FC.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"

        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Cheques received for one income, with bank code and name, state, drawer and due date as
    ''' dd/mm/yyyy text. A cheque whose bank is missing from BANCO is dropped by the inner join.
    ''' </summary>
    Function DsRecorrerCheque(ByVal CodigoIngreso As Long) As SqlDataReader
        Dim dr As SqlDataReader
        Dim cmd As New SqlCommand

        sql = ""
        sql = "SELECT C.CODFORMACOBRO AS CODFORMACOBRO, C.CODBANCO AS CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO, RTRIM(B.DESBANCO)AS DESBANCO, RTRIM(C.NUMCHEQUE) AS " &
            "NUMCHEQUE, C.CODESTADO AS CODESTADO, RTRIM(C.LIBRADOR) AS LIBRADOR,CONVERT(VARCHAR(10), C.FECHAVCTO, 103) AS VENCIMIENTO FROM CAJACHEQUESRECIBIDOS C " &
            "INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO WHERE C.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Card payments for one income with the card type description. Rows whose CODTARJETA has no
    ''' TIPOTARJETA entry are excluded.
    ''' </summary>
    Function DsRecorrerTarjeta(ByVal CodigoIngreso As Long) As SqlDataReader
        Dim dr As SqlDataReader
        Dim cmd As New SqlCommand

        sql = ""
        sql = "SELECT CT.CODFORMACOBRO AS CODFORMACOBRO, CT.CODTARJETA AS CODTARJETA, RTRIM(T.DESTARJETA) AS DESTARJETA, RTRIM(CT.NUMTARJETA) AS NUMTARJETA " &
            "FROM CAJATARJETAS CT INNER JOIN TIPOTARJETA T ON CT.CODTARJETA = T.CODTARJETA WHERE CT.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Credit notes applied to one income. A null CODDEVOLUCION is reported as 0, so a caller can
    ''' tell "no return" from a real return code.
    ''' </summary>
    Function DsRecorrerNotaCredito(ByVal CodigoIngreso As Long) As SqlDataReader
        Dim dr As SqlDataReader
        Dim cmd As New SqlCommand

        sql = ""
        sql = "SELECT NC.CODFORMACOBRO, NC.NUMNOTACREDITO, ISNULL(NC.CODDEVOLUCION,0) AS CODDEVOLUCION FROM CAJANOTACREDITO NC " &
            "WHERE CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Retentions are not kept in a table of their own. They are the CAJAFORMACOBRO rows whose
    ''' payment type has NUMFORCOBRO 'RET', returned with their number and date in style 103.
    ''' </summary>
    Function DsRecorrerRetencion(ByVal CodigoIngreso As Long) As SqlDataReader
        Dim dr As SqlDataReader
        Dim cmd As New SqlCommand

        sql = ""
        ' The vbCrLf separators only split the statement into lines. The unsized CONVERT(VARCHAR,
        ' ...) uses SQL Server's default length, which is long enough for a dd/mm/yyyy date.
        sql = "SELECT CODFORMACOBRO AS CODFORMACOBRO, RTRIM(NUMRETENCION) AS NUMERORETENCION, CONVERT(VARCHAR,FECHARET,103) AS FECHARETENCION" & vbCrLf &
            "FROM CAJAFORMACOBRO CFC" & vbCrLf &
            "INNER JOIN TIPOFORMACOBRO TFC ON TFC.CODFORCOBRO = CFC.CODFORCOBRO" & vbCrLf &
            "WHERE NUMFORCOBRO = 'RET' AND CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' For each currency of the company, returns the rate row dated at that currency's latest
    ''' FECHAMOVIMIENTO. Example: rates stored on the 1st and the 5th yield only the 5th's
    ''' FACTORCOBRO and FACTORVENTA. If two rows share that latest date, the currency appears twice,
    ''' and a currency with no COTIZACION rows does not appear at all.
    ''' </summary>
    Public Function RecorrerCotizacion(codigo_empresa As Integer) As SqlDataReader
        Dim dr As SqlDataReader
        Dim cmd As New SqlCommand

        sql = ""
        sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, "
        sql = sql + "ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA FROM MONEDA M, COTIZACION C WHERE(M.CODMONEDA = C.CODMONEDA) "
        ' The correlated subquery is evaluated per currency, so each MONEDA row is compared only
        ' with its own rates; null factors are reported as 0.
        sql = sql + "AND M.CODEMPRESA = " & codigo_empresa & " AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO "
        sql = sql + "WHERE CO.CODMONEDA = M.CODMONEDA)"
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
            Return Nothing
        Finally
        End Try
    End Function

End Class
