' Reports whether a DbExcelType supports periods by indexing a fixed table with the enum's integer
' value; only the fourth and fifth entries are True.
Namespace DbCore
    Friend Module DbExcelTypeExtensions

        Private ReadOnly PeriodSupport As Boolean() = {
            False,
            False,
            False,
            True,
            True,
            False,
            False,
            False,
            False,
            False,
            False,
            False,
            False,
            False
        }

        Function IsPeriodSupported(excelType As DbExcelType) As Boolean
            Return PeriodSupport(excelType)
        End Function

    End Module
End Namespace
