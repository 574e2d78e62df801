''' <summary>
''' Explicit values fix the numeric code of each kind.
''' </summary>
Public Enum LegacyRssFrameKind As Integer
  Command = 0
  Sweep = 1
End Enum
