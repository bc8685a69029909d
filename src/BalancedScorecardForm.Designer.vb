<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class BalancedScorecardForm
	Inherits System.Windows.Forms.Form

	'Form-luokka ylikirjoittaa Dispose-metodin jäsentämään komponentin listauksen siivoamisen.
	<System.Diagnostics.DebuggerNonUserCode()>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Vaaditaan Windows Form -suunnittelijaa
	Private components As System.ComponentModel.IContainer

	'HUOMAUTUS: seuraava proseduuri vaaditaan Windows Form -suunnittelijaa varten
	'Sitä voidaan muokata Windows Form -suunnittelijan avulla.  
	'Älä muokkaa sitä koodieditorin avulla.
	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		SuspendLayout()
		' 
		' BalancedScorecardForm
		' 
		AutoScaleDimensions = New SizeF(7F, 15F)
		AutoScaleMode = AutoScaleMode.Font
		ClientSize = New Size(800, 450)
		Name = "BalancedScorecardForm"
		Text = "BalancedScorecardForm"
		ResumeLayout(False)
	End Sub
End Class
