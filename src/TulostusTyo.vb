''' <summary>Tulostettava työ: nimet, sivumäärä ja sivun piirtotoiminto.</summary>
Public Class TulostusTyo
    Public Nimi As String = ""
    Public DokumenttiNimi As String = ""
    ''' <summary>
    ''' Nothing makes the preview build its title from Nimi.
    ''' </summary>
    Public EsikatseluOtsikko As String = Nothing
    Public Sivuja As Integer = 1
    ''' <summary>
    ''' Must be set before any export. It receives the graphics and a 1-based page number.
    ''' </summary>
    Public Piirra As Action(Of Graphics, Integer)
    Public OletusTiedostonimi As String = ""
End Class
