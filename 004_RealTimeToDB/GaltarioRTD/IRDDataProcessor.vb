''' <summary>
''' The row a data processor gets before it is written: cells by column name. Unknown names read
''' Nothing and writes to them are ignored.
''' </summary>
Public Interface IRDDataRow
    Default Property Item(ByVal columnName As String) As Object
End Interface

''' <summary>
''' A data-processor plug-in, loaded by RealTimeToDB from its DataProcessor setting. AppStart runs when
''' the manager starts, ProcessRow for each row before it is written (False skips the row), AppStop
''' when it closes.
''' </summary>
Public Interface IRDDataProcessor
    Sub AppStart()
    Sub AppStop()
    Function ProcessRow(ByVal data As IRDDataRow) As Boolean
End Interface
