' Shared, stateless helpers for ADO.NET tables and datasets, for turning enum and Boolean values
' into one-letter codes, and for fixed date bounds. Nothing is kept between calls, so the members
' can be called in any order.
Imports System.Windows.Forms

Public Class SmartLib

    Public Enum SystemObjectType
        Screen = 1
        Process = 2
        Enquiry = 3
        Report = 4
    End Enum

    ' Method for DataTable
    Public Shared Sub DBMakeDataTableCaptionAsColumn(ByRef dt As System.Data.DataTable)
        Dim c As System.Data.DataColumn

        ' Only a property of each column changes, not the Columns collection, so looping over it
        ' while assigning is allowed. Any caption set before is overwritten.
        For Each c In dt.Columns
            dt.Columns(c.ColumnName).Caption = c.ColumnName
        Next
    End Sub

    ''' <summary>
    ''' Copies by column name. For example, with source columns (A, B) and destination columns (B,
    ''' C), each new row gets B from the source and C keeps its default. Source columns missing from
    ''' the destination are dropped.
    ''' </summary>
    Public Shared Sub DBCopyDataTableToDataTableWithColumnExists(ByVal dtSource As System.Data.DataTable, ByVal dtDestination As System.Data.DataTable)
        Dim row As System.Data.DataRow
        Dim column As System.Data.DataColumn

        ' Clearing first makes the call replace the destination's rows instead of appending to
        ' them.
        dtDestination.Rows.Clear()

        For Each row In dtSource.Rows
            With dtDestination
                Dim rowDestination As System.Data.DataRow = .NewRow
                For Each column In dtSource.Columns
                    If .Columns.Contains(column.ColumnName) Then
                        rowDestination(column.ColumnName) = row(column.ColumnName)
                    End If
                Next
                ' Rows added this way are in the Added state, so the destination will report
                ' changes.
                .Rows.Add(rowDestination)
            End With
        Next
    End Sub

    ''' <summary>
    ''' The Case Else branch also returns "R", so an out-of-range value cast to the enum, such as 0
    ''' or 5, gives the Report code.
    ''' </summary>
    Public Shared Function GetSystemObjectType(ByVal enumSystemObjectType As SystemObjectType) As String
        Select Case enumSystemObjectType
            Case SystemObjectType.Screen
                Return "S"
            Case SystemObjectType.Process
                Return "P"
            Case SystemObjectType.Enquiry
                Return "Q"
            Case SystemObjectType.Report
                Return "R"
            Case Else
                Return "R"
        End Select
    End Function

    Public Shared Function SmartMaxDate() As DateTime

        ' Together with SmartMinDate's 1 January 1899, this gives a fixed date range that does not
        ' depend on DateTime.MinValue or MaxValue.
        SmartMaxDate = New DateTime(3000, 1, 1)

    End Function

    Public Shared Function SmartMinDate() As DateTime

        SmartMinDate = New DateTime(1899, 1, 1)

    End Function


    ' Method for System22
    Public Shared Sub OpenURL(ByVal URL As String)

        ' Any exception from Process.Start reaches the caller, because nothing here catches it.
        System.Diagnostics.Process.Start(URL)

    End Sub

    ' Method for DataSet
    Public Shared Function HasChanges(ByVal dataSet As System.Data.DataSet) As Boolean
        Dim t As Integer
        Dim r As Integer
        Dim c As Integer

        ' A missing DataSet is treated as having no changes.
        If dataSet Is Nothing Then
            Return False
        End If

        ' The loops stop at the first change found and return True. Tables with no rows or no
        ' columns add nothing to the result.
        For t = 0 To dataSet.Tables.Count - 1
            For r = 0 To dataSet.Tables(t).Rows.Count - 1
                For c = 0 To dataSet.Tables(t).Columns.Count - 1
                    ' first check if row state is in added or deleted state
                    If dataSet.Tables(t).Rows(r).RowState = System.Data.DataRowState.Added OrElse dataSet.Tables(t).Rows(r).RowState = System.Data.DataRowState.Deleted Then
                        Return True
                    End If

                    ' no need to check row state modified because user might not have changed the value.
                    If Not dataSet.Tables(t).Rows(r)(c, System.Data.DataRowVersion.Original).Equals(dataSet.Tables(t).Rows(r)(c, System.Data.DataRowVersion.Current)) Then
                        Return True
                    End If
                Next
            Next
        Next

        Return False
    End Function

    Public Shared Function ConvertBooleanToYN(ByVal bValue As Boolean) As String
        Dim strYN As String

        If bValue Then
            strYN = "Y"
        Else
            strYN = "N"
        End If

        ConvertBooleanToYN = strYN
    End Function


End Class
