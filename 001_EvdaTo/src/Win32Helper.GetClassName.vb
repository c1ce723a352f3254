Partial Public Class Win32Helper

    ''' <summary>
    ''' The Win32 form of GetClassName that ShopManagementMitchellSE.CustomersAndTextMessages and .SchedulingAndCoupons call: fills ClassName
    ''' with at most MaxCount characters of the window's class name and returns their count.
    ''' </summary>
    Public Shared Function GetClassName(hWnd As IntPtr, ClassName As System.Text.StringBuilder, MaxCount As Integer) As Integer
        Return GetClassNameW(hWnd, ClassName, MaxCount)
    End Function

End Class
