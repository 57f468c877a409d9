' A WPF user control that lists a folder's subfolders and files as stacked rows and lets the user
' select them by clicking or by dragging a rectangle. Review resolves the target path, Ekle fills
' _list with PathType entries, and UpdateControls builds one ExplorerViewerThinItem per entry that
' passes the name filter, tagging each row with its index into _list. The selection is kept as the
' row controls themselves in _selecteditems. SelectedItems, GetSelectedFiles and
' GetSelectedFolders map those tags back to _list, so the tags are meaningful only until the list
' is rebuilt. A quick second release on a row opens it, raising PathOpen or FileOpen, and with
' AutoReview a folder is then listed in place.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.IO
Partial Public Class UCListExplorerViewer
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' Used only in Normal item mode, to work out how many rows fit per line or column.
    ''' </summary>
    Dim ButtonRectHeight As Integer = 100
    Dim ButtonRectWidth As Integer = 80
    ''' <summary>
    ''' Holds the row controls themselves, not PathType values; each control's Tag is its index into
    ''' _list, and its Selected property is set late-bound.
    ''' </summary>
    Private _selecteditems As New List(Of Object)
#Region "ItemBackGroundColorOne"
    ''' <summary>
    ''' The four item colors are copied onto each row when it is built, so a change shows only after
    ''' the next rebuild.
    ''' </summary>
    Property ItemBackGroundColorOne As Color = Color.FromArgb(0, 0, 0, 0)
#End Region
#Region "ItemBackGroundColorTwo"
    Property ItemBackGroundColorTwo As Color = Color.FromArgb(120, 0, 0, 0)
#End Region
#Region "ItemForeGroundColorOne"
    Property ItemForeGroundColorOne As Color = Colors.Black
#End Region
#Region "ItemForeGroundColorTwo"
    Property ItemForeGroundColorTwo As Color = Colors.White
#End Region
#Region "SelectedItems"
    ''' <summary>
    ''' Builds a new list on each call by looking up each selected row's Tag in _list, in the order
    ''' the rows were selected.
    ''' </summary>
    ReadOnly Property SelectedItems As List(Of PathType)
        Get
            Dim latr As New List(Of PathType)
            For i As Integer = 0 To _selecteditems.Count - 1
                latr.Add(_list.Item(_selecteditems(i).tag))
            Next
            Return latr
        End Get
    End Property

    ''' <summary>
    ''' Entries listed in FileAndDirectory mode were already split into Folder or File by Ekle, so
    ''' they are sorted correctly here.
    ''' </summary>
    Function GetSelectedFiles() As List(Of String)
        Dim retlist As New List(Of String)
        Dim prc As PathType
        For i As Integer = 0 To _selecteditems.Count - 1
            prc = _list.Item(_selecteditems(i).tag)
            If prc.Type = PathTypes.File Then
                retlist.Add(prc.Path)
            End If
        Next
        Return retlist
    End Function
    Function GetSelectedFolders() As List(Of String)
        Dim retlist As New List(Of String)
        Dim prc As PathType
        For i As Integer = 0 To _selecteditems.Count - 1
            prc = _list.Item(_selecteditems(i).tag)
            If prc.Type = PathTypes.Folder Then
                retlist.Add(prc.Path)
            End If
        Next
        Return retlist
    End Function
#End Region
#Region "SelectedOneMore"
    ''' <summary>
    ''' When False, rectyenile does nothing, so the drag rectangle is never drawn or resized.
    ''' </summary>
    Property SelectedOneMore As Boolean = True
#End Region
#Region "StartedPath"
    ''' <summary>
    ''' Alias for the Path field; setting it does not reload the listing, but Loaded passes it to
    ''' Review when AutoReview is on.
    ''' </summary>
    Property StartedPath As String
        Get
            Return Path
        End Get
        Set(ByVal value As String)
            Path = value
        End Set
    End Property
#End Region
    ''' List
    ReadOnly Property List As List(Of PathType)
        Get
            Return Me._list
        End Get
    End Property
#Region "PathType"
    ''' <summary>
    ''' Folder entries are stored without a trailing backslash, so GetName returns the folder's own
    ''' name.
    ''' </summary>
    Structure PathType
        Dim Path As String
        Dim Type As PathTypes
        Public Sub New(ByVal pth As String, ByVal typ As PathTypes)
            Path = pth
            Type = typ
        End Sub
        ''' <summary>
        ''' Takes the last non-empty segment after splitting on backslashes: "C:\Data\a.txt" gives
        ''' "a.txt", and "C:\Data\" splits into "C:", "Data", "" and so gives "Data".
        ''' </summary>
        Function GetName() As String
            Dim parts() As String = Path.Split("\")
            If parts.Length = 0 Then
                Return ""
            End If
            If parts(parts.Length - 1) = "" Then
                If parts.Length = 1 Then
                    Return ""
                Else
                    Return parts(parts.Length - 2)
                End If
            Else
                Return parts(parts.Length - 1)
            End If
        End Function
        ''' <summary>
        ''' Returns everything after the last dot anywhere in the path: "report.tar.gz" gives "gz",
        ''' and a path with no dot gives "".
        ''' </summary>
        Function GetPattern() As String
            Dim x As Int16 = Path.LastIndexOf(".")
            If x <> -1 Then
                Return Path.Substring(x + 1)
            Else
                Return ""
            End If
        End Function
    End Structure
#End Region
#Region "Private Propertits"
    ''' <summary>
    ''' When False, folders skip the name filter and are always shown; when True they must match
    ''' FilterList like files.
    ''' </summary>
    Public FolderEnabledOnFilter As Boolean = True
    ''' <summary>
    ''' Each entry is matched case-insensitively as a substring of the item name; an empty list
    ''' shows every entry.
    ''' </summary>
    Public FilterList As New List(Of String)
    ''' <summary>
    ''' After Review this holds the current folder with a trailing backslash, or "" when no folder
    ''' is open.
    ''' </summary>
    Public Path As String = ""
    Private ParentPath As String = ""
    Private _list As New List(Of PathType)
    Private rect As Border = New Border

    ''' <summary>
    ''' p1 is the press point and p2 the current point, both relative to LayoutRoot; p3 is the
    ''' pointer relative to the whole control and is used for edge scrolling.
    ''' </summary>
    Private p1, p2, p3 As Point
    Private mouseisdown As Boolean = False
    ''' <summary>
    ''' Set and cleared by the Ctrl key handlers; it switches RefreshSelected from replacing the
    ''' selection to toggling it.
    ''' </summary>
    Private ctrlisdown As Boolean = False
#End Region
#Region "Events"
    '''Viewer Event
    ''' <summary>
    ''' Klasör Açıldığında Tetiklenir.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event PathOpen(ByVal sender As Object, ByVal e As PathType)
    ''' <summary>
    ''' Dosya Açıldığında Tetiklenir.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event FileOpen(ByVal sender As Object, ByVal e As PathType)
    ''' <summary>
    ''' Seçim yapıldığında Tetiklenir
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event PathsSelected(ByVal sender As Object, ByVal e As List(Of PathType))
    ''' <summary>
    ''' İçerik Güncellendiğinde Tetiklenir.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event Reviewed(ByVal sender As Object, ByVal e As PathType)
#End Region
#Region "Enumslar"
    ''' <summary>
    ''' FileAndDirectory is only a listing mode for Ekle; the stored entries come out as Folder or
    ''' File.
    ''' </summary>
    Enum PathTypes
        Folder
        File
        Disc
        FileAndDirectory
    End Enum
#End Region
#Region "_ViewerConTentAligment"
    Enum ViewerConTentAligmentEnum
        Left
        Top
    End Enum
    ''' <summary>
    ''' Only decides whether Normal mode counts items across the width or down the height.
    ''' </summary>
    Private _ViewerConTentAligment As ViewerConTentAligmentEnum = ViewerConTentAligmentEnum.Left
    Property ViewerContentAligment() As ViewerConTentAligmentEnum
        Get
            Return _ViewerConTentAligment
        End Get
        Set(ByVal value As ViewerConTentAligmentEnum)
            _ViewerConTentAligment = value
        End Set
    End Property
#End Region
#Region "_AutoReview"
    ''' <summary>
    ''' When True, Loaded lists Path, and opening a folder lists that folder.
    ''' </summary>
    Private _AutoReview As Boolean = True
    Property AutoReview() As Boolean
        Get
            Return _AutoReview
        End Get
        Set(ByVal value As Boolean)
            _AutoReview = value
        End Set
    End Property
#End Region
#Region "_ViewerItemType"
    Enum ViewerItemTypeEnum
        Normal = 0
        Thin = 1
    End Enum
    Private _ViewerItemType As ViewerItemTypeEnum = ViewerItemTypeEnum.Thin
    Property ViewerItemType() As ViewerItemTypeEnum
        Get
            Return _ViewerItemType
        End Get
        Set(ByVal value As ViewerItemTypeEnum)
            _ViewerItemType = value
        End Set
    End Property
#End Region
#Region "ViewerItem"
    Enum ViewerTypeEnum
        File = 0
        Directory = 1
        FileAndDirectory = 2
    End Enum
    ''' <summary>
    ''' Setting this rebuilds the rows from the current _list without rereading the disk; the new
    ''' mode picks files or folders only on the next Review.
    ''' </summary>
    Private _ViewerItem As ViewerTypeEnum = ViewerTypeEnum.FileAndDirectory
    Property ViewerItem() As ViewerTypeEnum
        Get
            Return _ViewerItem
        End Get
        Set(ByVal value As ViewerTypeEnum)
            _ViewerItem = value
            Me.Update()
        End Set
    End Property
#End Region
    ''' Click Without MousDown Method
    Private sonpozx, sonpozy As Double
    ''' <summary>
    ''' Position and time of the previous row click, used to recognise a second click as an open.
    ''' </summary>
    Private sontime As DateTime
    ''' Review
    Private islembitti As Boolean = True
    ''' <summary>
    ''' The last items-per-line count in Normal mode; -1 makes the first call always rebuild.
    ''' </summary>
    Private ensondizilim As Integer = -1
    Private updateisactive As Boolean = False
    Private dosyalar As List(Of FileInfo)
    ''' <summary>
    ''' ".." climbs one level, so "C:\A\B\" loses its last character to give "C:\A\B", then is cut
    ''' after the last backslash to give "C:\A\". "." keeps the current folder, and anything else
    ''' replaces it.
    ''' </summary>
    Sub Review(ByVal pth As String)
        If islembitti = False Then Exit Sub
        Try
            If pth = ".." Then
                Path = Path.Substring(0, Path.Length - 1)
                Path = Path.Substring(0, Path.LastIndexOf("\") + 1)
            ElseIf pth = "..." Then
                Path = Path.Substring(0, Path.LastIndexOf("\") + 1)
                Path = Path.Substring(0, Path.LastIndexOf("\") + 1)
            Else
                If pth = "." Then
                    Path = Path
                Else
                    Path = pth
                End If
            End If
            ' Adds a trailing backslash, so "C:\A" becomes "C:\A\"; a navigation step that throws,
            ' such as ".." on an empty path, resets Path to "".
            If Not Path.LastIndexOf("\") = Path.Length - 1 And Not Path = "" Then
                Path &= "\"
            End If
        Catch ex As Exception
            Path = ""
        End Try

        ParentPath = Path
        islembitti = False
        ' With no path, Ekle only clears the list, so the rebuild shows the not-found label.
        If Path = "" Then
            Ekle(Nothing, True, PathTypes.Disc)
            UpdateControls()
        Else
            If Me._ViewerItem = ViewerTypeEnum.Directory Then
                ' The backslash appended to each directory is stripped again by Ekle in Folder
                ' mode, and in FileAndDirectory mode it is what marks an entry as a folder.
                Ekle(Directory.GetDirectories(Path).Select(Function(d) d & "\").ToList)
            ElseIf Me._ViewerItem = ViewerTypeEnum.File Then
                Ekle(Directory.GetFiles(Path).ToList, True, PathTypes.File)
            ElseIf Me._ViewerItem = ViewerTypeEnum.FileAndDirectory Then
                ' Directories are listed first, then files, and that order is kept in the rows.
                Ekle(Directory.GetDirectories(Path).Select(Function(d) d & "\").Concat(Directory.GetFiles(Path)).ToList, True, PathTypes.FileAndDirectory)
            End If
            UpdateControls()
        End If
    End Sub

    ''' <summary>
    ''' Adopts the caller's list object as _list and rebuilds the rows; Path and ParentPath stay
    ''' unchanged.
    ''' </summary>
    Sub Review(ByVal obj As List(Of PathType))
        _list = obj
        UpdateControls()
    End Sub
    ''' <summary>
    ''' sıfırla clears the list before adding; istype chooses how each string becomes an entry.
    ''' </summary>
    Private Sub Ekle(ByVal lst As List(Of String), Optional ByVal sıfırla As Boolean = True, Optional ByVal istype As PathTypes = PathTypes.Folder)
        If sıfırla Then
            _list.Clear()
        End If
        If Not lst Is Nothing Then
            For Each itm As String In lst
                If istype = PathTypes.Folder Or istype = PathTypes.Disc Then
                    ' Drops the trailing backslash added by Review, so "C:\A\B\" is stored as
                    ' "C:\A\B".
                    itm = itm.Substring(0, itm.Length - 1)
                    If Not itm.IndexOf(ParentPath) = -1 And Not ParentPath = "" Then
                        _list.Add(New PathType(itm, istype))
                    Else
                        _list.Add(New PathType(itm, istype))
                    End If
                ElseIf istype = PathTypes.FileAndDirectory Then
                    ' In FileAndDirectory mode, a trailing backslash is the only sign that an
                    ' entry is a folder.
                    If itm(itm.Length - 1) = "\" Then
                        _list.Add(New PathType(itm, PathTypes.Folder))
                    Else
                        _list.Add(New PathType(itm, PathTypes.File))
                    End If
                Else
                    _list.Add(New PathType(itm, istype))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Running index over _list that is reset on each rebuild and also advanced for filtered-out
    ''' entries, so each row's Tag equals its entry's index in _list.
    ''' </summary>
    Dim art As Integer
    Private Sub UpdateControls(Optional ByVal sıfırla As Boolean = True)
        If _ViewerItemType = ViewerItemTypeEnum.Normal Then
            Dim diziw As Integer
            If _ViewerConTentAligment = ViewerConTentAligmentEnum.Left Then
                diziw = Me.LayoutRoot.RenderSize.Width \ (ButtonRectWidth + 5)
            Else
                diziw = Me.LayoutRoot.RenderSize.Height \ (ButtonRectHeight + 5)
            End If
            ' In Normal mode the controls are rebuilt only when the count per row or column
            ' changes. For example, a width of 500 gives 500 \ 85 = 5. An unchanged count exits
            ' here, and Reviewed is not raised, but Review is free to run again.
            If diziw <> ensondizilim Then
                ensondizilim = diziw
            Else
                islembitti = True
                Exit Sub
            End If
        End If
        ' inc counts only the rows actually shown, so the third visible row gets a top margin of
        ' 26 * 2 + 2 = 54.
        Dim i As Integer = 0, inc As Integer = 0
        Dim itmheight As Integer = 26
        ' Clearing the children also removes Label1 and any drag rectangle, which is why Label1 is
        ' added back when nothing is shown.
        If sıfırla Then
            Try
                art = 0
                Me.LayoutRoot.Children.Clear()
                ' The selected controls go with the old list, whose indexes their tags hold.
                _selecteditems = New List(Of Object)
                updateisactive = False
            Catch ex As Exception

            End Try

        End If

        For Each tm As PathType In Me._list
            Dim ekle As Boolean = True
            ' Unfiltered folders jump straight to ekleKontrol, past the filter loop.
            If tm.Type = PathTypes.Folder Then
                If FolderEnabledOnFilter = False Then
                    ekle = True
                    GoTo ekleKontrol
                End If
            End If

            If FilterList.Count <> 0 And ekle Then
                ekle = False
                For Each itmflt As String In FilterList
                    ' A match anywhere in the name counts, so ".txt" matches both "notes.txt" and
                    ' "a.txt.bak".
                    If Not tm.GetName.ToLower.LastIndexOf(itmflt.ToLower) = -1 Then
                        ekle = True
                        Exit For
                    End If
                Next
            End If
ekleKontrol:
            If ekle Then
                ' Folders and drives share one icon; every other entry gets the text-file icon.
                If _ViewerItemType = ViewerItemTypeEnum.Thin Then
                    Dim tmplat As ExplorerViewerThinItem
                    If tm.Type = PathTypes.Folder Then
                        tmplat = New ExplorerViewerThinItem(tm.Path, tm.GetName, New BitmapImage(New Uri("/BrabeZo;component/images/Folder_Open.png", UriKind.Relative)))
                    ElseIf tm.Type = PathTypes.Disc Then
                        tmplat = New ExplorerViewerThinItem(tm.Path, tm.GetName, New BitmapImage(New Uri("/BrabeZo;component/images/Folder_Open.png", UriKind.Relative)))
                    Else
                        tmplat = New ExplorerViewerThinItem(tm.Path, tm.GetName, New BitmapImage(New Uri("/BrabeZo;component/images/png_text_file.png", UriKind.Relative)))
                    End If
                    tmplat.BackGroundColorOne = Me.ItemBackGroundColorOne
                    tmplat.BackGroundColorTwo = Me.ItemBackGroundColorTwo
                    tmplat.ForeGroundColorOne = Me.ItemForeGroundColorOne
                    tmplat.ForeGroundColorTwo = Me.ItemForeGroundColorTwo
                    tmplat.SetBackGroundColors()
                    tmplat.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
                    tmplat.VerticalAlignment = Windows.VerticalAlignment.Top
                    tmplat.Height = itmheight
                    tmplat.Margin = New Thickness(0, itmheight * inc + 2, 0, 0)
                    tmplat.Tag = art
                    tmplat.Name = "viewritem" & art
                    ' The row's release handler runs before the release bubbles up to
                    ' LayoutRoot_MouseLeftButtonUp.
                    AddHandler tmplat.MouseLeftButtonUp, AddressOf Item_MouseLeftButton
                    Me.LayoutRoot.Children.Add(tmplat)
                    inc += 1
                Else

                End If
            End If
            art += 1
        Next

        If LayoutRoot.Children.Count = 0 Then
            Label1.Visibility = Windows.Visibility.Visible
            Label1.Content = "Not found folder or files."
            LayoutRoot.Children.Add(Label1)
        Else
            Label1.Visibility = Windows.Visibility.Collapsed
        End If
        islembitti = True
        ' Reviewed is raised after each full rebuild and carries the current Path as a Folder
        ' entry.
        RaiseEvent Reviewed(Me, New PathType(Path, PathTypes.Folder))
    End Sub


    ''' <summary>
    ''' In Normal mode this returns without rebuilding while the items-per-line count is unchanged.
    ''' </summary>
    Sub Update()
        UpdateControls()
    End Sub


    ''' <summary>
    ''' Without Ctrl, all rows are deselected and lst becomes the selection. With Ctrl, each row in
    ''' lst is toggled. PathsSelected is raised on every call, even when nothing changed.
    ''' </summary>
    Private Sub RefreshSelected(ByVal lst As List(Of Object))
        If Not ctrlisdown Then
            If Not _selecteditems.Count = 0 Then
                For Each itm In _selecteditems
                    itm.Selected = False
                Next
                _selecteditems.Clear()
            End If
            If Not lst Is Nothing Then
                If Not lst.Count = 0 Then
                    For Each kt In lst
                        kt.Selected = True
                    Next
                    ' Keeps the caller's list object as the selection; both callers pass a newly
                    ' created list.
                    _selecteditems = lst
                End If
            End If
        Else
            If Not lst Is Nothing Then
                If Not lst.Count = 0 Then
                    For Each nr In lst
                        Dim a As Boolean = False
                        If Not _selecteditems Is Nothing Then
                            If Not _selecteditems.Count = 0 Then
                                For Each fr In _selecteditems
                                    If fr.Equals(nr) Then
                                        a = True
                                        nr.Selected = False
                                        ' Exit For right after the removal leaves the loop before
                                        ' the enumerator touches the changed list again.
                                        _selecteditems.Remove(nr)
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        If a = False Then
                            nr.Selected = True
                            _selecteditems.Add(nr)
                        End If
                    Next
                End If
            End If
        End If
        RaiseEvent PathsSelected(Me, Me.SelectedItems)
    End Sub

    ''' <summary>
    ''' Each release selects the row. A release within 3 units of the previous one in both axes, and
    ''' within 4,000,000 ticks (0.4 s, at 100 ns per tick), opens the entry: a release at (11,6) 0.3
    ''' s after one at (10,5) opens it.
    ''' </summary>
    Private Sub Item_MouseLeftButton(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Dim sonpozxt As Double = e.GetPosition(sender).X
            Dim sonpozyt As Double = e.GetPosition(sender).Y
            Dim itm As PathType = Me._list(sender.tag)
            Dim strys As New List(Of Object)
            strys.Add(sender)
            RefreshSelected(strys)
            If sonpozxt < sonpozx + 3 And sonpozxt > sonpozx - 3 And sonpozyt < sonpozy + 3 And sonpozyt > sonpozy - 3 Then
                If sontime.Ticks + 4000000 > Now.Ticks Then
                    If itm.Type = PathTypes.Folder Or itm.Type = PathTypes.Disc Then
                        RaiseEvent PathOpen(Me, itm)
                        ' Review rebuilds LayoutRoot from inside this row's own handler, replacing
                        ' the row that was clicked.
                        If _AutoReview Then Review(itm.Path)
                    Else
                        RaiseEvent FileOpen(Me, itm)
                    End If
                End If
            End If
            sonpozx = sonpozxt
            sonpozy = sonpozyt
            sontime = Now
        Catch ex As Exception

        End Try
    End Sub

    Private Sub UCListExplorerViewer_DragEnter(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DragEnter

    End Sub

    ''' <summary>
    ''' In the designer only the label is shown and no folder is read.
    ''' </summary>
    Private Sub UCListExplorerViewer_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try
            If Not System.ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then
                Label1.Visibility = Windows.Visibility.Collapsed
                If _AutoReview Then
                    Review(Path)
                End If
            Else
                Label1.Visibility = Windows.Visibility.Visible
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Key events reach this handler only while the control or one of its children has keyboard
    ''' focus.
    ''' </summary>
    Private Sub LayoutRoot_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.LeftCtrl Or e.Key = Key.RightCtrl Then
            ctrlisdown = True
        End If
        If Keyboard.Modifiers = ModifierKeys.Control Then
            If e.Key = Key.V Then

            End If
        End If
    End Sub

    Private Sub LayoutRoot_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyUp
        If e.Key = Key.LeftCtrl Or e.Key = Key.RightCtrl Then
            ctrlisdown = False
        End If
    End Sub


#Region "drag_drop_Rectangle"

    ''' <summary>
    ''' Both points start at the press position, so the rectangle begins at zero size; it is added
    ''' last, so it is drawn above the rows.
    ''' </summary>
    Private Sub LayoutRoot_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles LayoutRoot.MouseLeftButtonDown
        Try

            p2 = e.GetPosition(sender)
            p1 = e.GetPosition(sender)
            LayoutRoot.Children.Add(rect)
            mouseisdown = True
            rectyenile()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LayoutRoot_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles LayoutRoot.MouseLeftButtonUp
        p2 = e.GetPosition(sender)
        p1 = e.GetPosition(sender)
        If mouseisdown Then
            ' The rectangle's extent comes from its margin and size, both in LayoutRoot
            ' coordinates like the rows' margins.
            Dim rctmin_x As Double = rect.Margin.Left
            Dim rctmin_y As Double = rect.Margin.Top

            Dim rctmax_y As Double = rect.Height
            Dim rctmax_x As Double = rect.Width
            ' A plain click leaves the rectangle at 0 by 0, so this is skipped and the selection
            ' set by the row handler stays.
            If Not rctmax_y = 0 Or Not rctmax_x = 0 Then
                lstofselecteditems = New List(Of Object)
                For Each tr As Object In LayoutRoot.Children
                    Try
                        ' Children that are not items, such as the selection Border and the empty
                        ' listing's label, fail this conversion and are skipped by the Catch.
                        Dim tmpbtn As ExplorerViewerThinItem = tr
                        ' Selects any row whose margin box overlaps the rectangle at all, even by
                        ' an edge.
                        If tmpbtn.Margin.Top + tmpbtn.ActualHeight >= rctmin_y And tmpbtn.Margin.Top <= rctmin_y + rctmax_y And tmpbtn.Margin.Left + tmpbtn.ActualWidth >= rctmin_x And tmpbtn.Margin.Left <= rctmin_x + rctmax_x Then
                            lstofselecteditems.Add(tr)
                        End If
                    Catch ex As Exception

                    End Try
                Next
                RefreshSelected(lstofselecteditems)
            End If
        End If
        ' p1 and p2 were set to the same point above, so this shrinks the rectangle to zero before
        ' it is removed.
        rectyenile()
        LayoutRoot.Children.Remove(rect)
        mouseisdown = False
    End Sub

    Private lstofselecteditems As New List(Of Object)

    ''' <summary>
    ''' The rectangle spans the two points: p1 (50,80) and p2 (20,120) give a margin of (20,80), a
    ''' width of 30 and a height of 40.
    ''' </summary>
    Sub rectyenile()
        If Me.SelectedOneMore Then
            Dim gradientstops As New GradientStopCollection
            Dim stop1 As New GradientStop
            stop1.Color = Color.FromArgb(140, 0, 0, 0)
            Dim stop2 As New GradientStop
            stop2.Offset = 1
            stop2.Color = Color.FromArgb(120, 0, 0, 0)
            gradientstops.Add(stop1)
            gradientstops.Add(stop2)
            rect.Background = New LinearGradientBrush(gradientstops, 1)
            rect.HorizontalAlignment = Windows.HorizontalAlignment.Left
            rect.VerticalAlignment = Windows.VerticalAlignment.Top
            rect.Margin = New Thickness(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y), 0, 0)
            rect.Height = Math.Abs(p1.Y - p2.Y)
            rect.Width = Math.Abs(p1.X - p2.X)
            If Not rect.Height = 0 Or Not rect.Width = 0 Then
                ' While a non-empty rectangle is being dragged within 30 units of the control's
                ' top or bottom edge, each call scrolls scgrid by one unit.
                If p3.Y > Me.ActualHeight - 30 Then
                    scgrid.ScrollToVerticalOffset(scgrid.VerticalOffset + 1)
                End If
                If p3.Y < 30 Then
                    scgrid.ScrollToVerticalOffset(scgrid.VerticalOffset - 1)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The rectangle follows the pointer only between press and release.
    ''' </summary>
    Private Sub LayoutRoot_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles LayoutRoot.MouseMove
        If mouseisdown Then
            p3 = e.GetPosition(Me)
            p2 = e.GetPosition(sender)

            rectyenile()
        End If
    End Sub

#End Region

End Class
