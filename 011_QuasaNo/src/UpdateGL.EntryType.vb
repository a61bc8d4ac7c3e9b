Partial Class UpdateGL
    ' PostGraph's debit flag: -1 (VB True) posts a debit, anything else a credit.
    Friend Enum EntryType
        Debit = -1
        Credit = 0
    End Enum
End Class
