' Builds one chart of accounts layout: a chart name, ten category names, one-byte category indexes
' and audit dates. Names are 60-character fields 96 bytes apart from offset 61, and each index
' byte lies 61 bytes after its name starts, so NAME_SALES at 61 pairs with SALES_INDEX at 122 and
' NAME_PURCHASE at 157 with PURCHASE_INDEX at 218.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildChartOfAccounts(_data As Byte()) As ChartOfAccountsFunctions.ChartData

        Dim _chartData As New ChartOfAccountsFunctions.ChartData
        _chartData.CHART_NAME = ReadCp1252String(_data, 0, 60).Trim

        _chartData.NAME_CAPITAL_RESERVES = ReadCp1252String(_data, 829, 60).Trim
        _chartData.NAME_CURRENT_ASSETS = ReadCp1252String(_data, 541, 60).Trim
        _chartData.NAME_CURRENT_LIABILITIES = ReadCp1252String(_data, 637, 60).Trim
        _chartData.NAME_EXPENSE = ReadCp1252String(_data, 253, 60).Trim
        _chartData.NAME_FIXED_ASSETS = ReadCp1252String(_data, 445, 60).Trim
        _chartData.NAME_LONG_TERM_LIABILITIES = ReadCp1252String(_data, 733, 60).Trim
        _chartData.NAME_OVERHEADS = ReadCp1252String(_data, 349, 60).Trim
        _chartData.NAME_PURCHASE = ReadCp1252String(_data, 157, 60).Trim
        _chartData.NAME_SALES = ReadCp1252String(_data, 61, 60).Trim
        _chartData.NAME_TAXATION = ReadCp1252String(_data, 925, 60).Trim

        _chartData.SALES_INDEX = _data(122)
        _chartData.CAPITAL_RESERVES_INDEX = _data(890)
        _chartData.CURRENT_ASSETS_INDEX = _data(602)
        _chartData.CURRENT_LIABILITIES_INDEX = _data(698)
        _chartData.EXPENSE_INDEX = _data(314)
        _chartData.FIXED_ASSETS_INDEX = _data(506)
        _chartData.LONG_TERM_LIABILITIES_INDEX = _data(794)
        _chartData.OVERHEADS_INDEX = _data(410)
        _chartData.PURCHASE_INDEX = _data(218)

        Try
            ' An unreadable create or modify date does not fail the build: the untyped Catch
            ' substitutes the OLE Automation zero date, so callers see that date instead of an
            ' exception.
            _chartData.RECORD_CREATE_DATE = ReadOADate(_data, 1021)
        Catch
            _chartData.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        _chartData.RECORD_DELETED = ReadInt16(_data, 1037)
        Try
            _chartData.RECORD_MODIFY_DATE = ReadOADate(_data, 1029)
        Catch
            _chartData.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try

        Return _chartData

    End Function

End Module
