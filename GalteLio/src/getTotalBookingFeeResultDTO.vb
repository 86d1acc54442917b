''' <summary>
''' Holds three Decimal amounts: total fee, VAT amount and total amount.
''' </summary>
Public Class getTotalBookingFeeResultDTO
    Property NTOTAL_FEE As Decimal
    Property NVAT_AMOUNT As Decimal
    Property NTOTAL_AMOUNT As Decimal
End Class
