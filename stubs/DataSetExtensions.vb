' STAND-IN for the one member of System.Data.DataSetExtensions that the plug-in calls:
' DataTable.AsDataView. Mono's DataSetExtensions throws PlatformNotSupportedException there, so this
' gives the same view: all current rows of the table, sortable and filterable, edits going to the table.
Namespace System.Data
    <Runtime.CompilerServices.Extension>
    Public Module DataTableExtensions
        <Runtime.CompilerServices.Extension>
        Public Function AsDataView(table As DataTable) As DataView
            Return New DataView(table)
        End Function
    End Module
End Namespace
