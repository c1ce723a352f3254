''' <summary>
''' Holds a coupon's text fields and its category ID and name. The parameterless constructor sets
''' every field to an empty string. The full constructor does the same first and then overwrites
''' each field from its arguments, so a Nothing argument leaves that field Nothing.
''' </summary>
Public Class CouponItem
    Property CouponID As String
    Property CategoryID As String
    Property Category As String
    Property Title As String
    Property Description As String
    Property Disclaimer As String

    Sub New()
        CouponID = String.Empty
        CategoryID = String.Empty
        Category = String.Empty
        Title = String.Empty
        Description = String.Empty
        Disclaimer = String.Empty
    End Sub

    Sub New(CouponID As String, Title As String, Description As String, Disclaimer As String, CategoryID As String, Category As String)
        Me.CouponID = String.Empty
        Me.CategoryID = String.Empty
        Me.Category = String.Empty
        Me.Title = String.Empty
        Me.Description = String.Empty
        Me.Disclaimer = String.Empty
        Me.CouponID = CouponID
        Me.Title = Title
        Me.Description = Description
        Me.Disclaimer = Disclaimer
        Me.CategoryID = CategoryID
        Me.Category = Category
    End Sub
End Class
