' Shows a list of title entries in a checkable data grid and tracks how many rows the user has
' ticked. Load rebuilds a private DataTable from a sorted list, optionally filtered by production
' year, then rebinds the grid and hides the helper columns. Left clicks, the context menu and the
' public Uncheck and Clear methods change the Check column and keep the running count in step.
' Every change to the count raises CheckedChanged. The eColName indexes, the DataTable columns and
' the grid's columns must all stay in the same order.
Imports System.Globalization

Public Class ucList

    ''' <summary>
    ''' Raised by the NumChecked setter with the new count after every assignment.
    ''' </summary>
    Public Event CheckedChanged(ByVal Count As Integer)
    ''' <summary>
    ''' Kept up to date step by step by the click handlers, not by recounting the rows.
    ''' </summary>
    Dim m_NumChecked As Integer
    ''' <summary>
    ''' Set only by UpdateItemsSource from the table's row count, so Load returns the number of rows
    ''' actually bound.
    ''' </summary>
    Dim m_NumTitles As Integer

    Dim m_TitleTable As DataTable

    ''' <summary>
    ''' The order matches the columns added in DefineDataset, because these values are used as
    ''' integer indexes into grdList.Columns and DataRowView items. Reorder both together.
    ''' </summary>
    Private Enum eColName
        Check
        Title
        Year
        Locality
        Rating
        Released
        RawID
        ID
        OriginalTitle
        RawTitle
    End Enum

#Region "Properties"
    ''' <summary>
    ''' The setter raises CheckedChanged even when the value does not change, so reset the count
    ''' through this property, not the field, to keep listeners informed.
    ''' </summary>
    Private Property NumChecked As Integer
        Get
            Return m_NumChecked
        End Get
        Set(ByVal value As Integer)
            m_NumChecked = value
            RaiseEvent CheckedChanged(m_NumChecked)
        End Set
    End Property
#End Region

#Region "public functions"

    Public Sub Clear()
        Try
            ' Before the first Load the table does not exist; then nothing happens and no event is
            ' raised.
            If Not m_TitleTable Is Nothing Then
                m_TitleTable.Clear()
                NumChecked = 0
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scans every row and returns the raw IDs of the ticked ones, or an empty array when no table
    ''' exists yet.
    ''' </summary>
    Public Function GetCheckedIDs() As String()
        Dim arlIDs As New List(Of String)
        Dim row As DataRow
        Try
            If Not m_TitleTable Is Nothing Then
                For row_counter As Integer = 0 To m_TitleTable.Rows.Count - 1
                    row = m_TitleTable.Rows(row_counter)
                    If CBool(row("Check")) Then
                        arlIDs.Add(CStr(row("RawID")))
                    End If
                Next
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
        Return arlIDs.ToArray
    End Function

    ''' <summary>
    ''' Clears Check on each row whose RawID equals ID, then lowers the checked count by one.
    ''' </summary>
    Public Sub Uncheck(ID As String)
        Dim row As DataRow
        Try
            For row_counter As Integer = 0 To m_TitleTable.Rows.Count - 1
                row = m_TitleTable.Rows(row_counter)
                If row("RawID") = ID Then row("Check") = False
            Next
            NumChecked -= 1
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the table from scratch and resets both counters. If an exception occurs, it returns
    ''' whatever m_NumTitles held at that point, which is 0 once the reset has run.
    ''' </summary>
    Public Function Load(TitleEntryList As SortedList(Of String, TitleEntry), ProdYear As String) As Integer
        Try
            If m_TitleTable Is Nothing Then DefineDataset()
            m_TitleTable.Clear()
            m_NumTitles = 0
            NumChecked = 0
            'disable column width setting
            For Each col As DataGridColumn In grdList.Columns
                ' Setting each width to zero and then back to Auto makes the grid measure the
                ' columns again for the new rows instead of keeping the widths from the previous
                ' load.
                col.Width = 0R
                col.Width = DataGridLength.Auto
            Next
            For Each TitleEntry As TitleEntry In TitleEntryList.Values
                ' An empty ProdYear keeps every entry. With "1999", only entries whose ProdYear is
                ' 1999 are kept. A non-numeric value throws here, which skips UpdateItemsSource.
                If ProdYear = String.Empty OrElse CInt(ProdYear) = TitleEntry.ProdYear Then
                    Dim row As DataRow = m_TitleTable.NewRow

                    row("Check") = False
                    ' The original title is appended in brackets only when it is present and
                    ' differs. For example, Title "A" with OriginalTitle "B" displays "A (B)".
                    If TitleEntry.OriginalTitle = String.Empty OrElse TitleEntry.Title = TitleEntry.OriginalTitle Then
                        row("Title") = TitleEntry.Title
                        row("OriginalTitle") = String.Empty
                    Else
                        row("Title") = String.Format("{0} ({1})", TitleEntry.Title, FixOriginalTitle(TitleEntry.OriginalTitle))
                        row("OriginalTitle") = TitleEntry.OriginalTitle
                    End If
                    row("Year") = TitleEntry.ProdYear
                    row("Locality") = TitleEntry.Locality
                    row("Rating") = TitleEntry.Rating
                    ' An unset Date and any date not after the cutoff show "?". Other dates use
                    ' the current culture's short date pattern.
                    If TitleEntry.ReleaseDate > New Date(1900, 1, 1) Then
                        row("Released") = TitleEntry.ReleaseDate.ToString("d")
                    Else
                        row("Released") = "?"
                    End If
                    ' RawID keeps the unformatted ID for lookups, filters and the context menu. ID
                    ' is only the display form.
                    row("RawID") = TitleEntry.ProfileID
                    row("ID") = FormatID(TitleEntry.ProfileID)
                    row("RawTitle") = TitleEntry.Title
                    m_TitleTable.Rows.Add(row)
                End If
            Next
            UpdateItemsSource()
        Catch ex As Exception
            ShowError(ex)
        End Try
        Return m_NumTitles
    End Function

#End Region

#Region "Private functions"
    ''' <summary>
    ''' The column order here must match eColName.
    ''' </summary>
    Private Sub DefineDataset()
        Try
            m_TitleTable = New DataTable("Titles")
            With m_TitleTable
                .Columns.Add(New DataColumn("Check", Type.GetType("System.Boolean")))
                .Columns.Add(New DataColumn("Title", Type.GetType("System.String")))
                .Columns.Add(New DataColumn("Year", Type.GetType("System.Int32")))
                .Columns.Add(New DataColumn("Locality", Type.GetType("System.String")))
                .Columns.Add(New DataColumn("Rating", Type.GetType("System.String")))
                .Columns.Add(New DataColumn("Released", Type.GetType("System.String")))
                .Columns.Add(New DataColumn("RawID", Type.GetType("System.String")))
                .Columns.Add(New DataColumn("ID", Type.GetType("System.String")))
                .Columns.Add(New DataColumn("OriginalTitle", Type.GetType("System.String")))
                .Columns.Add(New DataColumn("RawTitle", Type.GetType("System.String")))
            End With
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Function FixOriginalTitle(Indata As String) As String
        Dim retval As String = Indata
        Try
            If UseTitleCase Then
                Dim ci As New CultureInfo("en-US", False)
                ' The text is lowercased first because ToTitleCase leaves all-capital words as
                ' they are, so "THE BIG SLEEP" becomes "The Big Sleep". On an exception the input
                ' is returned unchanged.
                retval = ci.TextInfo.ToTitleCase(Indata.ToLower)
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
        Return retval
    End Function

    Private Function FormatID(Indata As String) As String
        Dim retval As String = "?"
        Try
            ' The part before the dot is the ID and the part after it is the locality suffix. With
            ' more than one dot, the suffix is dropped.
            Dim parts As String() = Indata.Split(CChar("."))
            Dim LocalityPart As String = String.Empty
            Dim IDpart As String = String.Empty

            If parts.Length = 2 Then LocalityPart = parts(1)
            IDpart = parts(0)

            If Indata.StartsWith("I") OrElse Indata.StartsWith("V") Then

            Else
                '   UPC
                If IDpart.Length = 12 Then
                    ' A 12-character ID is split 6+6, so "012345678905" becomes "012345-678905". A
                    ' 13-character ID is split 1+6+6, so "1234567890123" becomes
                    ' "1-234567-890123". Any other length leaves an empty ID part.
                    IDpart = String.Format("{0}-{1}", IDpart.Substring(0, 6), IDpart.Substring(6))
                ElseIf IDpart.Length = 13 Then
                    IDpart = String.Format("{0}-{1}-{2}", IDpart.Substring(0, 1), IDpart.Substring(1, 6), IDpart.Substring(7))
                Else
                    IDpart = String.Empty
                End If
            End If
            ' For example, "012345678905.2" gives "012345-678905.2", or just "012345-678905" when
            ' HideLocalityID is set.
            If LocalityPart = String.Empty OrElse HideLocalityID Then
                retval = IDpart
            Else
                retval = String.Format("{0}.{1}", IDpart, LocalityPart)
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
        Return retval
    End Function

    Private Sub UpdateItemsSource()
        Try
            ' Clearing ItemsSource first makes the grid generate its columns again. That is why
            ' the three helper columns must be hidden again after every rebind.
            grdList.ItemsSource = Nothing
            grdList.ItemsSource = m_TitleTable.DefaultView
            grdList.Columns(eColName.RawID).Visibility = Visibility.Collapsed
            grdList.Columns(eColName.OriginalTitle).Visibility = Visibility.Collapsed
            grdList.Columns(eColName.RawTitle).Visibility = Visibility.Collapsed
            m_NumTitles = m_TitleTable.Rows.Count
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

#End Region

#Region "Context menu"

    Private Sub cmnuContrib_Click(sender As Object, e As RoutedEventArgs) Handles cmnuContrib.Click
        Try
            If Not (grdList.SelectedItem Is Nothing) Then
                Dim drView As DataRowView = CType(grdList.SelectedItem, DataRowView)
                Dim ID As String = CStr(drView.Item(eColName.RawID))
                ' Builds a contribution-notes web address with the raw ID appended to the query
                ' string and passes it to Process.Start.
                Process.Start(String.Format("{0}{1}", "http://www.invelos.com/Forums.aspx?task=contributionnotes&type=DVD&ProfileUPC=", ID))
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuCopyId_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCopyId.Click
        Try
            If Not (grdList.SelectedItem Is Nothing) Then
                Dim drView As DataRowView = CType(grdList.SelectedItem, DataRowView)
                ' Only the part before the dot is copied, without the locality suffix.
                Dim ID As String = CStr(drView.Item(eColName.RawID)).Split(CChar("."))(0)
                Clipboard.SetText(ID)
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub grdList_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles grdList.ContextMenuOpening
        Try
            If Not (grdList.SelectedItem Is Nothing) Then
                Dim drView As DataRowView = CType(grdList.SelectedItem, DataRowView)
                Dim ID As String = CStr(drView.Item(eColName.RawID))
                If ID.StartsWith("I") OrElse ID.StartsWith("V") Then
                    cmnuCopyId.IsEnabled = False
                Else
                    cmnuCopyId.IsEnabled = True
                End If
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuUncheck_Click(sender As Object, e As RoutedEventArgs) Handles cmnuUncheck.Click
        Try
            If Not m_TitleTable Is Nothing Then
                For row_counter As Integer = 0 To m_TitleTable.Rows.Count - 1
                    ' Every row is unticked and the count is then set to 0 once, raising a single
                    ' event.
                    m_TitleTable.Rows(row_counter).Item("Check") = False
                Next
            End If
            NumChecked = 0
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
#End Region

    Private Sub grdList_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles grdList.MouseUp
        Try
            If e.ChangedButton = MouseButton.Left AndAlso grdList.SelectedIndex >= 0 Then
                'only action if left mouse
                Dim ID As String = CStr(grdList.SelectedCells(0).Item(eColName.RawID))
                Dim Filter As String = String.Format("RawID = '{0}'", ID)
                Dim Cells As DataRow() = m_TitleTable.Select(Filter)
                Dim oldCheck As Boolean = CBool(Cells(0)("Check"))
                Cells(0)("Check") = Not oldCheck

                If oldCheck Then
                    NumChecked -= 1
                Else
                    NumChecked += 1
                End If
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

End Class
