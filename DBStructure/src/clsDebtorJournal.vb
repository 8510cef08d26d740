Partial Public Class clsDebtorJournal

End Class
