Namespace My

    ''' <summary>
    ''' The application-framework start: the welcome form opens first. Starting a game only hides
    ''' it, so the forms end the program themselves through Sovellus.SuljeJosEiNakyviaLomakkeita.
    ''' </summary>
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThrough()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = False
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterAllFormsClose
        End Sub

        <Global.System.Diagnostics.DebuggerStepThrough()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.RavintolaSimulaatio.My.MyProject.Forms.TervetuloForm
        End Sub

    End Class

End Namespace
