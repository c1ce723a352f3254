''' <summary>
''' Shows a promotional page in the embedded browser and switches to an order portal page when the
''' user picks an action. The portal page is addressed by the shop's phone and the
''' BOT.MessageManager.sKey setting. Two visibility states alternate: Buy Now and Call Back on the
''' welcome page, Cancel on the portal page, which leads back to the welcome page.
''' </summary>
Public Class ReviewManagerUpgradeForm
    Private Const BASE_URL As String = ""

    Private Sub ReviewManagerUpgradeForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadWelcomePage()

    End Sub

    Private Sub LoadWelcomePage()
        Dim Url As String = "https://vendor.example/productsupport/reviewpromo.aspx"
        MainWebBrowser.Navigate(Url)

        BuyNowButton.Visible = True
        CallBackButton.Visible = True
        CancelButton.Visible = False

    End Sub


    Private Sub BuyNowButton_Click(sender As Object, e As EventArgs) Handles BuyNowButton.Click
        PerformAction("order")

    End Sub

    Private Sub CallBackButton_Click(sender As Object, e As EventArgs) Handles CallBackButton.Click
        PerformAction("call")

    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        LoadWelcomePage()

    End Sub
    Private Sub PerformAction(ActionType As String)
        MainWebBrowser.Navigate("about:blank")

        Dim Url As String = "https://vendor.example/portal/orderreviewpro.aspx?shopphone={0}&txtlicensekey={1}&type={2}"
        ' Phone and key are URL-encoded, but ActionType is inserted raw; the shown callers pass
        ' only "order" or "call".
        Url = String.Format(Url, EvdaTo.HttpHelper.UrlEncode(EvdaTo.ShopManagement.Instance.GetShop.Phone),
            EvdaTo.HttpHelper.UrlEncode(CStr(EvdaTo.ShopManagement.Instance.Settings.Setting("BOT.MessageManager.sKey"))), ActionType)
        MainWebBrowser.Navigate(Url)

        ' These visibility values are the reverse of those set in LoadWelcomePage, so exactly one
        ' page's buttons are shown.
        BuyNowButton.Visible = False
        CallBackButton.Visible = False
        CancelButton.Visible = True

    End Sub

End Class
