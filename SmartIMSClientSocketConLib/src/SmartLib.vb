' Collects shared helpers for DataTable and DataSet handling, single-letter codes for system
' object types, Y/N flags, fixed date bounds and opening a URL. The methods are Shared,
' independent of each other, and keep no state between calls.
Imports RemObjects.DataAbstract
Imports System.Data.sqlClient
Imports System.Security.Cryptography
Imports System.Resources
Imports System.Windows.Forms
Imports System.Data
Imports System.Diagnostics

Public Class SmartLib

  Enum SystemObjectType
    Screen = 1
    Process = 2
    Enquiry = 3
    Report = 4
  End Enum


  ''' <summary>
  ''' Sets each column's caption to its own name, replacing any caption already set.
  ''' </summary>
  Public Shared Sub DBMakeDataTableCaptionAsColumn(ByRef dt As DataTable)
    Dim col As DataColumn
    For Each col In dt.Columns
      dt.Columns(col.ColumnName).Caption = col.ColumnName

    Next

  End Sub


  ''' <summary>
  ''' Clears the destination rows first, then copies each source row by column name, skipping names
  ''' the destination lacks; destination-only columns keep the defaults from NewRow. For example,
  ''' copying source (A, B) into destination (B, C) fills B and leaves C at its default.
  ''' </summary>
  Shared Sub DBCopyDataTableToDataTableWithColumnExists(ByVal dtSource As Data.DataTable, ByVal dtDestination As Data.DataTable)

    dtDestination.Rows.Clear()
    Dim newRow As DataRow
    For Each oRow As DataRow In dtSource.Rows
      With dtDestination
        newRow = .NewRow
        For Each col As DataColumn In dtSource.Columns
          If .Columns.Contains(col.ColumnName) Then
            newRow.Item(col.ColumnName) = oRow(col.ColumnName)
          End If
        Next
        .Rows.Add(newRow)
      End With
    Next

  End Sub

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
      ' Any value outside 1 to 4, such as a cast 0 or 5, returns "R", the same code as Report.
      Case Else
        Return "R"
    End Select

  End Function

  ''' <summary>
  ''' Both date bounds are built fresh on each call with a zero time of day.
  ''' </summary>
  Public Shared Function SmartMaxDate() As DateTime
    Return New DateTime(3000, 1, 1)
  End Function

  Public Shared Function SmartMinDate() As DateTime
    Return New DateTime(1899, 1, 1)
  End Function

  Public Shared Sub OpenURL(ByVal URL As String)
    ' Hands the string straight to Process.Start, so what opens depends on how the system resolves
    ' it.
    Process.Start(URL)
  End Sub


  ''' <summary>
  ''' Compares stored values instead of relying on RowState, so a modified row whose values were
  ''' set back counts as unchanged. Added and deleted rows always count, but only in tables with at least one
  ''' column, because that check sits inside the column loop. Returns False for Nothing or a set
  ''' with no rows.
  ''' </summary>
  Public Shared Function HasChanges(ByVal dataSet As DataSet) As Boolean
    If dataSet Is Nothing Then Return False

    For tableIndex As Integer = 0 To dataSet.Tables.Count - 1
      For rowIndex As Integer = 0 To dataSet.Tables(tableIndex).Rows.Count - 1
        For columnIndex As Integer = 0 To dataSet.Tables(tableIndex).Columns.Count - 1
          ' This check has to come before the Original/Current comparison, because added rows have
          ' no Original version and deleted rows have no Current version, and reading either would
          ' throw.
          If dataSet.Tables(tableIndex).Rows(rowIndex).RowState = DataRowState.Added OrElse _
              dataSet.Tables(tableIndex).Rows(rowIndex).RowState = DataRowState.Deleted Then
            Return True
          End If
          ' Equals compares the boxed values, so two DBNull values count as equal, and a null that
          ' stays null is no change.
          If _
              Not _
              (dataSet.Tables(tableIndex).Rows(rowIndex)(columnIndex, DataRowVersion.Original).Equals( _
                                                                      dataSet.Tables(tableIndex).Rows(rowIndex)( _
                                                                          columnIndex, DataRowVersion.Current))) Then
            Return True
          End If
        Next
      Next
    Next

    Return False
  End Function


  ''' <summary>
  ''' Maps True to "Y" and False to "N".
  ''' </summary>
  Public Shared Function ConvertBooleanToYN(ByVal bValue As Boolean) As String
    If bValue Then
      Return "Y"
    Else
      Return "N"
    End If
  End Function

End Class
