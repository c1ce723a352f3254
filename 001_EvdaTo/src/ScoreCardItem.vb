''' <summary>
''' Holds one scorecard tally as plain properties. It keeps red, yellow and green counts, with red
''' and yellow split by recommendations, notes and pictures, plus rule switches, picture minimums,
''' vehicle-image flags and a technician name. Only isPassedRuleCheckRequired starts False among the
''' flags.
''' </summary>
Public Class ScoreCardItem


    ''' <summary>
    ''' Does nothing itself; every default comes from the property initializers below.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Property isPassedRuleCheck As Boolean = True
    Public Property isPassedRuleCheckRequired As Boolean = False

    Public Property totalRed As Integer = 0
    Public Property totalRedWithRecs As Integer = 0
    Public Property totalRedWithNotes As Integer = 0
    Public Property totalRedPictures As Integer = 0

    Public Property totalYellow As Integer = 0
    Public Property totalYellowWithRecs As Integer = 0
    Public Property totalYellowWithNotes As Integer = 0
    Public Property totalYellowPictures As Integer = 0

    Public Property totalGreen As Integer = 0
    Public Property totalGreenPictures As Integer = 0

    Public Property ruleRedNote As Boolean = True
    Public Property ruleRedRec As Boolean = True
    Public Property ruleYellowNote As Boolean = True
    Public Property ruleYellowRec As Boolean = True

    ''' <summary>
    ''' Int32 is the same type as Integer, so these behave like the counts above.
    ''' </summary>
    Public Property ruleRedPicturesRequired As Int32 = 0
    Public Property ruleYellowPicturesRequired As Int32 = 0
    Public Property ruleGreenPicturesRequired As Int32 = 0

    Public Property isVehicleImage As Boolean = True
    Public Property isVehicleImageRequired As Boolean = True

    Public Property Technician As String = ""
End Class
