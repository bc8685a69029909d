Partial Class TapahtumaDialog
    Inherits Form
End Class
