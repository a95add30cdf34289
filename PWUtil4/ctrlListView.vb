Option Strict On
Option Explicit On
Imports System.ComponentModel
''' <summary>
''' Klasse erfüllt die Möglichkeit auf Click oder aufruf von "Sorter" ab einer spalte
''' aufsteigend oder absteigend zu sortieren.
''' </summary>
''' <remarks></remarks>
''' <summary>
''' ListView that sorts by a clicked column. Repeated clicks on the same column toggle the
''' direction.
''' </summary>
Public Class ctrlListView
    Inherits System.Windows.Forms.ListView

    ''' <summary>
    ''' Vergleichsklasse für Sortierung
    ''' </summary>
    ''' <remarks></remarks>
    Class ListViewItemComparer
        Implements IComparer
        ''' <summary>
        ''' Column index to compare. An item with fewer subitems compares as "".
        ''' </summary>
        Dim col As Integer

        ''' <summary>
        ''' Konstruktor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            col = 0
        End Sub
        ''' <summary>
        ''' Konstruktor
        ''' </summary>
        ''' <param name="column">Spaltennr.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal column As Integer)
            col = column
        End Sub
        ''' <summary>
        ''' führt den vergleich durch
        ''' </summary>
        ''' <param name="x">1. Objekt</param>
        ''' <param name="y">2. Objekt</param>
        ''' <returns>Rückgabewert</returns>
        ''' <remarks></remarks>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim xs As String = ""
            Dim ys As String = ""
            With CType(x, System.Windows.Forms.ListViewItem)
                If .SubItems.Count > col Then
                    xs = .SubItems(col).Text
                End If
            End With
            With CType(y, System.Windows.Forms.ListViewItem)
                If .SubItems.Count > col Then
                    ys = .SubItems(col).Text
                End If
            End With
            ' The direction is read from the owning ListView, so x must be attached to one. Texts
            ' are compared as culture-sensitive strings, so "10" sorts before "9".
            If CType(x, System.Windows.Forms.ListViewItem).ListView.Sorting = Windows.Forms.SortOrder.Descending Then
                Return -(String.Compare(xs, ys))
            Else
                Return String.Compare(xs, ys)
            End If
        End Function
    End Class

    ''' <summary>
    ''' The value -1 means no column has been sorted yet, and ResumeLayout re-sorts only when this
    ''' is 0 or more.
    ''' </summary>
    Private m_SortedColumn As Integer = -1
    ''' <summary>
    ''' Sortiert die Spalten der Liste.
    ''' </summary>
    ''' <param name="column">Nummer der Spalte.</param>
    ''' <param name="newsort">Die Sortierungsart.</param>
    ''' <remarks></remarks>
    Public Sub Sorter(ByVal column As Integer, _
            Optional ByVal newsort As SortOrder = SortOrder.None)
        With Me
            ' The same column without an explicit order toggles the direction. A new column starts
            ' ascending unless newsort is given.
            If column = m_SortedColumn Then
                If newsort = SortOrder.None Then
                    If .Sorting = SortOrder.Ascending Then
                        .Sorting = SortOrder.Descending
                    Else
                        .Sorting = SortOrder.Ascending
                    End If
                Else
                    .Sorting = newsort
                End If
            Else
                m_SortedColumn = column
                If newsort = SortOrder.None Then
                    .Sorting = SortOrder.Ascending
                Else
                    .Sorting = newsort
                End If
            End If
            .ListViewItemSorter = New ListViewItemComparer(column)
            .Sort()
        End With
    End Sub
    ''' <summary>
    ''' Suspndieren des Layouts
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Sub SuspendLayout()
        ' Only calls through a ctrlListView reference reach this method, because it overloads
        ' rather than overrides. A call via a ListView reference keeps the sorter.
        MyBase.SuspendLayout()
        ' - Turn the item sorter off while we add items.
        Me.ListViewItemSorter = Nothing

    End Sub
    ''' <summary>
    ''' Freigabe derSuperklasse
    ''' </summary>
    ''' <param name="performlayout"></param>
    ''' <remarks></remarks>
    Public Overloads Sub ResumeLayout(ByVal performlayout As Boolean)
        MyBase.ResumeLayout(performlayout)

        ' - Only sort if someone has clicked on a column header.
        If m_SortedColumn >= 0 Then
            Dim xCol As Integer = m_SortedColumn

            ' - Don't let the sorter toggle the direction of the sort.
            m_SortedColumn = -1

            Call Sorter(xCol, Me.Sorting)
        End If
    End Sub
    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
    End Sub

    ''' <summary>
    ''' Bei einer Größenänderung wird die letzte Spalte in der Größe vergrößert damit
    ''' die anderen Spalten aud ihre max Breite abhpassen.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        With Me
            If .Columns.Count > 0 Then
                ' A width of -2 lets the last column fill the remaining client width.
                .Columns(.Columns.Count - 1).Width = -2
            End If
        End With
    End Sub
    ''' <summary>
    ''' Wenn auf eine Spaltenüberschrift geklickt wird, sortiere die Spalte.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnColumnClick(ByVal e As System.Windows.Forms.ColumnClickEventArgs)
        MyBase.OnColumnClick(e)
        Call Sorter(e.Column)
    End Sub

End Class
