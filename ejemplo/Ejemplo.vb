' Creates the library as a host program does, lists the differences of each branch, corrects them
' and lists again.
Module Ejemplo
    Sub Main()
        Dim v As New Verificacion()
        Listar(v)
        Console.WriteLine("VerificacionGeneral(1, """") = " & v.VerificacionGeneral(1, ""))
        Listar(v)
    End Sub

    Sub Listar(v As Verificacion)
        Dim dr = v.LeerMovimientos("", 1)
        Do
            Console.WriteLine("-- sucursal")
            While dr.Read()
                Console.WriteLine(dr("NUMSUCURSAL") & " " & dr("DESPRODUCTO") & ": CANTIDAD " & dr("CANTIDAD") &
                                  ", TOTALSALDO " & dr("TOTALSALDO") & ", desde " & dr("ULTIMOINVENTARIO"))
            End While
        Loop While dr.NextResult()
        dr.Close()
    End Sub
End Module
