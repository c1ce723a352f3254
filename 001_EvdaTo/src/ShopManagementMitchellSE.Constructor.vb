' Gives the partial class a parameterless constructor that just runs ShopManagement's constructor.
Imports System.Data.SqlClient
Imports System.ServiceProcess

Partial Public Class ShopManagementMitchellSE
  Inherits ShopManagement

  Public Sub New()
    MyBase.New()
  End Sub

End Class
