Partial Class frmImports
    Inherits System.Windows.Forms.Form

End Class
