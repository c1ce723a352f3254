''' <summary>
''' Carries one coupon's ID, category, title, description and disclaimer as strings, each set to an
''' empty string unless supplied through the six-argument constructor.
''' </summary>
Public Class CouponItem
   Public Property CouponID As String
   Public Property CategoryID As String
   Public Property Category As String
   Public Property Title As String
   Public Property Description As String
   Public Property Disclaimer As String

    Public Sub New()
        CouponID = String.Empty
        CategoryID = String.Empty
        Category = String.Empty
        Title = String.Empty
        Description = String.Empty
        Disclaimer = String.Empty
    End Sub

    Public Sub New(CouponID As String, Title As String, Description As String, Disclaimer As String, CategoryID As String, Category As String)
        Me.CouponID = String.Empty
        Me.CategoryID = String.Empty
        Me.Category = String.Empty
        Me.Title = String.Empty
        Me.Description = String.Empty
        Me.Disclaimer = String.Empty
        ' The arguments overwrite the empty defaults set just above, so a Nothing argument leaves
        ' that property Nothing.
        Me.CouponID = CouponID
        Me.Title = Title
        Me.Description = Description
        Me.Disclaimer = Disclaimer
        Me.CategoryID = CategoryID
        Me.Category = Category
    End Sub
End Class
