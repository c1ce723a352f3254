Imports System.Data.SqlClient
Imports System.ServiceProcess

Partial Public Class ShopManagementMitchellSE
  Inherits ShopManagement

  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' All four flags start False, so no feature counts as native until set.
  ''' </summary>
  Private _IsEnhancedScheduler As Boolean = False
  Private _IsNativeSignatureCapture As Boolean = False
  Private _IsNativeInspection As Boolean = False
  Private _IsPhoneNumberNote As Boolean = False
End Class
