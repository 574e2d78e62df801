' Declares private enumerations that name the form's annotation interaction modes and the numbered
' stages of its automatic tuning sequence.
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' None has value zero, so it is what an uninitialized field of this enum holds.
    ''' </summary>
    Private Enum AnnotationInteraction As Integer
        None = 0
        PlaceText = 1
        PlaceRegionText = 2
        DrawRegion = 3
        DrawSlope = 4
    End Enum

    Private Enum AutomaticTuneStage As Integer
        OffsetCheck = 0
        GainBaseline = 1
        GainProbe = 2
        GainVerify = 3
        WeakSensitivityCheck = 4
        CompressionCheck = 5
        RangeFillVerify = 6
        FinalCalibration = 7
    End Enum
End Class
