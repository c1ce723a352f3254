' Saves and reads back each vehicle's lube sticker choice (day and odometer intervals, oil
' viscosity and oil type) in the BOT_LSP_Selection table. Each insert stamps DatePerformed with
' the database's NOW(), and the read takes the newest row for the vehicle. Both methods do nothing
' unless the vehicle ID is numeric.
Imports System.Data.Common
Imports System.Data.Odbc


Partial Public Class ShopManagementROWriter
    Inherits ShopManagement

    Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        ' Stays Nothing when the vehicle is missing, its ID is not numeric, or no row exists.
        Dim Result As LubeStickerItem = Nothing

        If Vehicle IsNot Nothing Then
            If IsNumeric(Vehicle.VehicleID) Then
                Dim SQL As String = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                SQL = String.Format(SQL, Vehicle.VehicleID)
                Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
                If Data.Rows.Count = 1 Then
                    Result = New LubeStickerItem
                    Result.Interval.AddDays = Data.Rows(0).Item("AddDays")
                    Result.Interval.AddOdometer = Data.Rows(0).Item("AddOdom")
                    ' A null OilViscosity becomes an empty string, and a null OilType becomes the
                    ' description "Custom Interval".
                    Result.Viscosity = Utilities.CheckDbNull(Data.Rows(0).Item("OilViscosity"), "")
                    Result.Interval.Description = Utilities.CheckDbNull(Data.Rows(0).Item("OilType"), "Custom Interval")
                End If
            End If
        End If

        Return Result
    End Function
    ''' <summary>
    ''' LubeSticker itself must not be Nothing, because its WorkOrder is read before any check.
    ''' </summary>
    Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    ' ODBC binds "?" markers by position, so the parameters below must be added in
                    ' column order; their names are not used for binding.
                    Dim SQL As String = "INSERT INTO BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, NOW())"
                    Dim Command As OdbcCommand = New OdbcCommand(SQL)
                    Command.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    Command.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    Command.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    Command.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    Command.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
                    _DatabaseConnection.Execute(Command)
                End If
            End If
        End If
    End Sub
End Class
