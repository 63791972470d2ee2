Imports System.Data
Imports SOLTAVIK.Helm.Core
Imports SOLTAVIK.Helm.Core.Billing
Imports Xunit

''' <summary>
''' Billing's vouchers and promotions as their engines build them from stored rows, and the cached reader
''' the core wraps around a database reader.
''' </summary>
Public Class BillingTests

    ''' <summary>The marker a stored date carries when it is not set.</summary>
    Private Const NoDate As Long = -777745684L

    Private Shared Function NewVoucher(ByVal Code As String, ByVal StartTicks As Long, ByVal EndTicks As Long) As Voucher
        ' Start and end are passed as ticks, with NoDate standing for an end not set.
        Return DirectCast(Create("Billing.Voucher", Code, 5, "Voucher " & Code, 10D, 0D, True, StartTicks, EndTicks, -777745684, 0, Date.UtcNow, Date.UtcNow), Voucher)
    End Function

    Private Shared Function NewPromotion(ByVal StartTicks As Long, ByVal EndTicks As Long) As Promotion
        Return DirectCast(Create("Billing.Promotion", "SPRING", 5, "Spring", 10D, 0D, True, StartTicks, EndTicks, 0D, -777745684, -777745684, Date.UtcNow, Date.UtcNow, 0, 0, Enumerators.CostIntervalTypeEnum.None), Promotion)
    End Function

    <Fact>
    Public Sub VoucherWithoutEndDateIsAvailableForUse()
        ' Started a day ago with no end, so now falls inside its window.
        Assert.True(NewVoucher("OPEN", Date.UtcNow.AddDays(-1).Ticks, NoDate).IsAvailableForUse)
    End Sub

    <Fact>
    Public Sub AvailableVouchersAreThoseWhoseWindowHoldsNow()
        Dim vouchers As VoucherCollection = DirectCast(Create("Billing.VoucherCollection"), VoucherCollection)
        ' Four windows around now: CURRENT spans it, OPEN started with no end, LATER hasn't
        ' started and OVER has ended.
        vouchers.Add(NewVoucher("CURRENT", Date.UtcNow.AddDays(-1).Ticks, Date.UtcNow.AddDays(1).Ticks))
        vouchers.Add(NewVoucher("OPEN", Date.UtcNow.AddDays(-1).Ticks, NoDate))
        vouchers.Add(NewVoucher("LATER", Date.UtcNow.AddDays(1).Ticks, Date.UtcNow.AddDays(2).Ticks))
        vouchers.Add(NewVoucher("OVER", Date.UtcNow.AddDays(-2).Ticks, Date.UtcNow.AddDays(-1).Ticks))

        Dim codes As New List(Of String)
        For Each v As Voucher In vouchers.IsAvailable
            codes.Add(v.VoucherCode)
        Next

        ' The array comparison also checks order, so the kept vouchers must come in the order they
        ' were added.
        Assert.Equal(New String() {"CURRENT", "OPEN"}, codes.ToArray())
    End Sub

    <Fact>
    Public Sub PromotionDatesNotSetReadAsNothing()
        Dim promotion As Promotion = NewPromotion(NoDate, NoDate)

        ' A date carrying the marker comes back as an empty Nullable, not as a date.
        Assert.False(promotion.AvailableStartDateUTC.HasValue)
        Assert.False(promotion.AvailableEndDateUTC.HasValue)
    End Sub

    <Fact>
    Public Sub PromotionWithoutEndDateIsAvailableForUse()
        ' The promotion's own check, over the same open-ended window as the voucher test.
        Assert.True(NewPromotion(Date.UtcNow.AddDays(-1).Ticks, NoDate).IsAvailableForUse(5, True))
    End Sub

    <Fact>
    Public Sub CachedReaderKeepsItsColumnCountOnceClosed()
        Dim table As New DataTable
        table.Columns.Add("Id", GetType(Integer))
        table.Columns.Add("Name", GetType(String))
        For id As Integer = 1 To 3
            table.Rows.Add(id, "row" & id)
        Next
        ' Both cached readers below wrap this one inner reader, over a table of two columns and
        ' three rows.
        Dim inner As New CacheDataReaderInt(table.CreateDataReader())

        Dim first As New CacheDataReader(inner)
        ' The first reader is read to the end and closed before the second is made.
        While first.Read()
        End While
        first.Close()

        ' Closing the first reader must not leave the shared inner reader reporting no columns.
        Assert.Equal(2, New CacheDataReader(inner).FieldCount)
    End Sub

End Class
