Partial Class ImageMetadataForm
  Inherits Form

  Private ReadOnly suppressCheck As New CheckBox()
End Class
