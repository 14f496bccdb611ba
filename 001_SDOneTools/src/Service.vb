''' <summary>
''' Le service SD-One : exécute les flux de toutes les sociétés chaque minute. Une exception
''' critique arrête le programme avec un code non nul, pour que le gestionnaire de services le
''' relance.
''' </summary>
Module Service
    Sub Main()
        While clsSDOne.ExecuteAll()
            Threading.Thread.Sleep(60000)
        End While
        Environment.Exit(1)
    End Sub
End Module
