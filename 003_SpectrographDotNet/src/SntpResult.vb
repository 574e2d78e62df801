''' <summary>
''' Holds one reply's times; Offset is network time minus the local round-trip midpoint.
''' </summary>
Public NotInheritable Class SntpResult
	Public Property Server As String = ""
	Public Property NetworkUtc As Date
	Public Property LocalUtc As Date
	Public Property ReceivedUtc As Date
	Public ReadOnly Property Offset As TimeSpan
		Get
			Return NetworkUtc - LocalUtc
		End Get
	End Property
End Class
