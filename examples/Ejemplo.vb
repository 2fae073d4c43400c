''' <summary>
''' What a caller does with SentRangoVendedor: lists the sellers of company 1, adds a range for
''' seller 10 and lists that seller's ranges. App.config points at the stand-in (see README.md).
''' </summary>
Module Ejemplo
    Sub Main()
        Dim sent As New SentRangoVendedor.SentRangoVendedor
        For Each fila As DataRow In sent.DsRecorrerCodigo(1).Tables(0).Rows
            Console.WriteLine("Vendedor " & fila("NUMVENDEDOR") & " (código " & fila("CODVENDEDOR") & ")")
        Next
        Console.WriteLine("Insertar: " & sent.Insertar(1, 1, "10", 1, 1, 500, 0, 1, "001-001", "12345678", "31/12/2027", "01/01/2027"))
        For Each fila As DataRow In sent.CargarDetNumeroRecibo(1, 10).Tables(0).Rows
            Console.WriteLine(fila("DESCOMPROBANTE") & ": " & fila("RANGO1") & " a " & fila("RANGO2") & ", último " & fila("ULTIMO") & ", timbrado " & fila("NROTIMBRADO") & " válido del " & fila("FECHAINICIOVALIDEZ") & " al " & fila("FECHAVALIDEZ"))
        Next
    End Sub
End Module
