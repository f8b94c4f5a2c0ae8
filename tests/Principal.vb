' Run by the tests with no argument (a test host always has some): opens the
' program, waits for mainForm_Shown to end and prints what the window shows.
Module Principal
    Sub Main()
        Dim programa = RalbeLix.Tests.Programa.Abre()
        programa.Aguarda()
        Console.WriteLine(programa.Le(Function(j) j.lblMensagem.Text & "|" & j.btnDownload.Visible & "|" & j.btnAdiar.Text))
        programa.Fecha()
    End Sub
End Module
