Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Starts the program as it starts itself (My.Application creating mainForm) on a
' thread of its own, and acts on the window as a user would.
Friend Class Programa
    Inherits RalbeLix.My.MyApplication

    ''' <summary>
    ''' Runs the application's own My.Application on a dedicated thread, hooks its main form as it
    ''' is created, and lets the test thread read and click the form through Invoke and BeginInvoke.
    ''' Abre returns once the instance exists, before the form may exist. Mostrada is set by Shown,
    ''' which is why Le and Clica are normally used after Aguarda. Responde and Espera are shared
    ''' because a message box can appear before Aguarda is reached.
    ''' </summary>
    Public ReadOnly Mostrada As New ManualResetEventSlim
    Public ReadOnly Mensagens As New List(Of String)
    Public Janela As mainForm
    Public AposCarregar As Action

    Protected Overrides Sub OnCreateMainForm()
        MyBase.OnCreateMainForm()
        Janela = MainForm
        ' Every label change is recorded for later assertions.
        AddHandler Janela.lblMensagem.TextChanged, Sub() Mensagens.Add(Janela.lblMensagem.Text)
        AddHandler Janela.Shown, Sub() Mostrada.Set()
        If AposCarregar IsNot Nothing Then AddHandler Janela.Load, Sub() AposCarregar()
    End Sub

    ' aposCarregar runs right after mainForm_Load.
    Shared Function Abre(Optional aposCarregar As Action = Nothing) As Programa
        Dim aberto As Programa = Nothing
        ' Only construction is awaited, because Run blocks its thread until the window closes.
        Dim criado As New ManualResetEventSlim
        Dim linha As New Thread(Sub()
                                    aberto = New Programa With {.AposCarregar = aposCarregar}
                                    criado.Set()
                                    aberto.Run(New String() {})
                                End Sub)
        ' Windows Forms needs a single-threaded apartment.
        linha.SetApartmentState(ApartmentState.STA)
        ' A background thread does not keep the test process alive if a window is left open.
        linha.IsBackground = True
        linha.Start()
        criado.Wait()
        Return aberto
    End Function

    ' Waits for mainForm_Shown to end.
    Sub Aguarda()
        Assert.True(Mostrada.Wait(60000), "mainForm_Shown não terminou")
    End Sub

    Function Le(Of T)(valor As Func(Of mainForm, T)) As T
        ' Invoke runs the read on the form's thread and waits for the value.
        Return CType(Janela.Invoke(Function() valor(Janela)), T)
    End Function

    Sub Clica(botao As Func(Of mainForm, Button))
        ' BeginInvoke returns at once, so a click that opens a modal box does not block the test.
        Janela.BeginInvoke(Sub() botao(Janela).PerformClick())
    End Sub

    ' Waits for a message box, answers it with the button given and returns its text.
    Shared Function Responde(resposta As DialogResult) As String
        Dim caixa As Form = Nothing
        Espera(Function()
                   ' The box is found by type name, and its text is read from a private field.
                   caixa = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible)
                   Return caixa IsNot Nothing
               End Function)
        Dim texto = CStr(caixa.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(caixa))
        ' Setting DialogResult on the modal box closes it with that answer.
        caixa.Invoke(Sub() caixa.DialogResult = resposta)
        Espera(Function() Not caixa.Visible)
        Return texto
    End Function

    Shared Sub Espera(condicao As Func(Of Boolean), Optional segundos As Integer = 60)
        Dim limite = DateTime.Now.AddSeconds(segundos)
        ' The condition is polled every 100 ms until it holds, and the test fails once the time
        ' limit has passed.
        Do Until condicao()
            Assert.True(DateTime.Now < limite, "tempo esgotado")
            Thread.Sleep(100)
        Loop
    End Sub

    Sub Fecha()
        If Janela IsNot Nothing AndAlso Not Janela.IsDisposed Then Janela.Invoke(Sub() Janela.Dispose())
    End Sub
End Class
