Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement


End Class 'ShopManagementMaxxTraxx
