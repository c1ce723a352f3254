''' <summary>
''' Holds one scorecard tally as plain settable properties with no logic of its own. It keeps counts
''' of red, yellow and green items, with red and yellow also counted by recommendations, notes and
''' pictures. It also keeps rule switches, vehicle-image flags and a technician name. Pass and rule
''' flags start True, isPassedRuleCheckRequired starts False, and every count starts at zero.
''' </summary>
Public Class ScoreCardItem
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
    ''' Picture minimums start at 0, so no pictures are demanded until a caller raises them.
    ''' </summary>
    Public Property ruleRedPicturesRequired As Integer = 0
    Public Property ruleYellowPicturesRequired As Integer = 0
    Public Property ruleGreenPicturesRequired As Integer = 0

    Public Property isVehicleImage As Boolean = True
    Public Property isVehicleImageRequired As Boolean = True

    Public Property Technician As String = ""

End Class
