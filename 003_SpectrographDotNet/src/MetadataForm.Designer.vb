Partial Public NotInheritable Class MetadataForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly report As New TextBox

End Class
