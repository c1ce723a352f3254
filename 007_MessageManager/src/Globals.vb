''' <summary>
''' Values shared by the whole program. IsReviewLicensed caches the answer of
''' MessageManagerHelper.IsReviewLicensed (the vendor's licence check for Review Pro); it stays
''' False until that check has said otherwise.
''' </summary>
Public Module Globals
    Public IsReviewLicensed As Boolean = False
End Module
