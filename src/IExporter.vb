''' <summary>
''' Contract Main uses to run each exporter and log its key and rows.
''' </summary>
Public Interface IExporter

    ReadOnly Property Key As String
    ReadOnly Property Rows As Integer
    ReadOnly Property Initialized As Boolean

    Sub Execute()

End Interface
