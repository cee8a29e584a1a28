' Builds a vertical list of DevExpress LabelControl rows, one per entry in ItemCollection, and
' relays each label's mouse and drag events, plus the list's own Scroll event, to listeners as
' this class's public events. The two UpdateItems overloads clear the list and rebuild it from
' VDMField items, and UpdateVoVItems appends rows built from plain strings. All three share the
' layout cursor x/y and the Label field, and they take icons from the main form's SVG collection.
' ListBox_Load must run once before scroll events are forwarded.
Option Compare Text

Namespace VDM
Partial Public Class ListBox

#Region "Declaration"
    ''' <summary>
    ''' Holds only the most recently created row, because each build step reassigns it.
    ''' </summary>
    Public Label As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Set on mouse enter to the hovered label's Tag, which is the field name or string item that
    ''' created the row.
    ''' </summary>
    Public ItemId As String
    ''' <summary>
    ''' UpdateItems expects VDMField elements and UpdateVoVItems expects Strings; an element of the
    ''' other type fails the typed For Each cast.
    ''' </summary>
    Public ItemCollection As New Collection
    Public bgEnterColor As Color
    Public bgLeaveColor As Color
    Public txtEnterColor As Color
    Public txtLeaveColor As Color
    ''' <summary>
    ''' Layout cursor for the next row; only y changes, growing by label height plus 11 for each row
    ''' added.
    ''' </summary>
    Public x As Integer
    Public y As Integer
    Public paddingInt As Integer
    Public Event item_Clicked(sender As Object, e As System.Windows.Forms.MouseEventArgs)
    Public Event item_MouseRelease(sender As Object, e As System.Windows.Forms.MouseEventArgs)
    Public Event item_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs)
    Public Event item_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs)
    Public Event item_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs)
    Public Event item_MouseLeave(sender As Object, e As System.EventArgs)
    Public Event item_MouseEnter(sender As Object, e As System.EventArgs)
    Public Event listbox_Scrolling(sender As ListBox, e As System.Windows.Forms.ScrollEventArgs)
    ''' <summary>
    ''' Case-insensitive substring filter on field names, applied only by the parameterless
    ''' UpdateItems; an empty value shows every field.
    ''' </summary>
    Public Filter As String = ""
    ''' <summary>
    ''' Becomes True on a left-button press over any row.
    ''' </summary>
    Public MouseIsDown As Boolean = False
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Each call subscribes listbox_Scroll again, so calling it twice raises listbox_Scrolling
    ''' twice per scroll.
    ''' </summary>
    Public Sub ListBox_Load(sender As VDM.ListBox)
        DevExpress.UserSkins.BonusSkins.Register()
        DevExpress.Skins.SkinManager.EnableFormSkins()
        AddHandler sender.Scroll, AddressOf listbox_Scroll
    End Sub

    Private Sub listbox_Scroll(sender As VDM.ListBox, e As ScrollEventArgs)
        RaiseEvent listbox_Scrolling(sender, e)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Copying the children into an array first lets the loop dispose labels without iterating a
    ''' collection that is being changed; other child controls are removed but not disposed.
    ''' </summary>
    Private Sub ClearItemControls()
        Dim oldControls(Me.Controls.Count - 1) As Control
        Me.Controls.CopyTo(oldControls, 0)
        Me.Controls.Clear()
        For Each ctrl As Control In oldControls
            If TypeOf ctrl Is DevExpress.XtraEditors.LabelControl Then ctrl.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the list from scratch, starting the first row 5 pixels down.
    ''' </summary>
    Public Sub UpdateItems()
        ClearItemControls()
        x = 0
        y = 5
        For Each item As VDMField In ItemCollection
            ' Both sides are upper-cased, so Filter "id" matches "CustomerId"; Or evaluates both
            ' operands on every item.
            If item.FieldName.ToUpper().Contains(Filter.ToUpper()) Or Filter = "" Then
                ' The only branch is Case Else, so every data type goes through the same
                ' row-building code.
                Select Case item.DataTypeIndex
                    Case Else
                        Try
                            Label = New DevExpress.XtraEditors.LabelControl
                            With Label
                                ' A missing Parent throws here, and the Catch logs it and skips
                                ' that item.
                                .Width = Me.Parent.Width + 100
                                .Tag = item.FieldName
                                .Name = item.FieldName
                                .Text = item.FieldName
                                .Location = New System.Drawing.Point(x, y)
                                .Appearance.ImageList = My.Forms.VDMMain.SVGCollectionDatatypes
                                ' Icon choice: index and key uses 8 with 9 on hover, index only
                                ' uses 9, key only uses 8 with the data-type icon on hover, and
                                ' neither uses the data-type icon.
                                If item.IsIndex Then
                                    If item.IsKey Then
                                        .Appearance.ImageIndex = 8
                                        .AppearanceHovered.ImageIndex = 9
                                    Else
                                        .Appearance.ImageIndex = 9
                                    End If
                                Else
                                    If item.IsKey Then
                                        .Appearance.ImageIndex = 8
                                        .AppearanceHovered.ImageIndex = item.DataTypeIndex
                                    Else
                                        Label.Appearance.ImageIndex = item.DataTypeIndex
                                    End If
                                End If

                                .ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
                                .LineVisible = True
                            End With
                            ' For example, with a 20-pixel label, the next row starts 31 pixels
                            ' lower.
                            y += Label.Height + 11
                            Label.AllowDrop = True
                            Me.Controls.Add(Label)
                            ' Handlers go only on the new label; older labels were removed and
                            ' disposed by ClearItemControls.
                            AddHandler Label.MouseEnter, AddressOf DragDropLabel_MouseEnter
                            AddHandler Label.MouseLeave, AddressOf DragDropLabel_OnMouseLeave
                            AddHandler Label.MouseMove, AddressOf DragDropLabel_mouseMove
                            AddHandler Label.MouseDown, AddressOf DragDropLabel_MouseDown
                            AddHandler Label.MouseUp, AddressOf DragDropLabel_MouseRelease
                            AddHandler Label.DragEnter, AddressOf DragDropLabel_DragEnter
                            AddHandler Label.DragDrop, AddressOf DragDropLabel_DragDrop
                        Catch ex As Exception
                            ' A failure is logged and the loop moves on to the next item, so one
                            ' bad field does not stop the rest of the list.
                            VDM.Core.ErrorHandling.wrtError(VDM.Core.ErrorHandling.ErrorPath, VDM.Core.ErrorHandling.SelectedTabPage.View.ViewName, "An error occured in UpdateListboxItem: " + ex.Message, False, "", "", 19874, VDM.Core.ErrorHandling.SettingsReader.ReturnConnection(VDM.Core.ErrorHandling.SettingsReader.SelectedConnection))
                        End Try
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' The argument is never read; it only selects this overload, which lists fields that are an
    ''' index or a key, ignores Filter, and starts at y = 0.
    ''' </summary>
    Public Sub UpdateItems(IndexOnly)
        ClearItemControls()
        x = 0
        y = 0
        For Each item As VDMField In ItemCollection
            ' The Try wraps the whole item, so a failure is logged and the loop continues with the
            ' next item.
            Try
                If item.IsIndex Or item.IsKey Then
                    Select Case item.DataTypeIndex
                        Case Else
                            Label = New DevExpress.XtraEditors.LabelControl
                            With Label
                                .Width = Me.Parent.Width + 100
                                .Tag = item.FieldName
                                .Name = item.FieldName
                                .Text = item.FieldName
                                .Location = New System.Drawing.Point(x, y)
                                .Appearance.ImageList = My.Forms.VDMMain.SVGCollectionDatatypes
                                If item.IsIndex Then
                                    If item.IsKey Then
                                        .Appearance.ImageIndex = 8
                                        .AppearanceHovered.ImageIndex = 9
                                    Else
                                        .Appearance.ImageIndex = 9
                                    End If
                                Else
                                    If item.IsKey Then
                                        .Appearance.ImageIndex = 8
                                        .AppearanceHovered.ImageIndex = item.DataTypeIndex
                                    Else
                                        Label.Appearance.ImageIndex = item.DataTypeIndex
                                    End If
                                End If

                                .ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
                                .LineVisible = True
                            End With
                            y += Label.Height + 11
                            Label.AllowDrop = True
                            Me.Controls.Add(Label)
                            AddHandler Label.MouseEnter, AddressOf DragDropLabel_MouseEnter
                            AddHandler Label.MouseLeave, AddressOf DragDropLabel_OnMouseLeave
                            AddHandler Label.MouseMove, AddressOf DragDropLabel_mouseMove
                            AddHandler Label.MouseDown, AddressOf DragDropLabel_MouseDown
                            AddHandler Label.MouseUp, AddressOf DragDropLabel_MouseRelease
                            AddHandler Label.DragEnter, AddressOf DragDropLabel_DragEnter
                            AddHandler Label.DragDrop, AddressOf DragDropLabel_DragDrop
                    End Select
                End If
            Catch ex As Exception
                VDM.Core.ErrorHandling.wrtError(VDM.Core.ErrorHandling.ErrorPath, VDM.Core.ErrorHandling.SelectedTabPage.View.ViewName, "An error occured in UpdateListboxItem: " + ex.Message, False, "", "", 19874, VDM.Core.ErrorHandling.SettingsReader.ReturnConnection(VDM.Core.ErrorHandling.SettingsReader.SelectedConnection))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Does not clear controls or reset x/y, so rows are appended below whatever is already shown,
    ''' and a second call adds duplicates.
    ''' </summary>
    Public Sub UpdateVoVItems()
        For Each item As String In ItemCollection
            Select Case 1
                Case Else
                    Label = New DevExpress.XtraEditors.LabelControl
                    With Label
                        .Width = Me.Parent.Width + 100
                        .Tag = item
                        .Name = item
                        .Text = item
                        .Location = New System.Drawing.Point(x, y)
                        ' The image list is assigned but no image index is set, so the row's icon
                        ' is left at the label's default.
                        .Appearance.ImageList = My.Forms.VDMMain.SVGCollectionDatatypes
                        .ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
                        .LineVisible = True
                    End With
                    y += Label.Height + 11 'label height plus margin
                    Label.AllowDrop = True
                    Me.Controls.Add(Label)
                    AddHandler Label.MouseEnter, AddressOf DragDropLabel_MouseEnter
                    AddHandler Label.MouseLeave, AddressOf DragDropLabel_OnMouseLeave
                    AddHandler Label.MouseMove, AddressOf DragDropLabel_mouseMove
                    AddHandler Label.MouseDown, AddressOf DragDropLabel_MouseDown
                    AddHandler Label.MouseUp, AddressOf DragDropLabel_MouseRelease
                    AddHandler Label.DragEnter, AddressOf DragDropLabel_DragEnter
                    AddHandler Label.DragDrop, AddressOf DragDropLabel_DragDrop
            End Select
        Next
    End Sub
#End Region

#Region "Mouseevents"

    ''' <summary>
    ''' Forwards mouse-up on any row as item_MouseRelease, with the label as sender.
    ''' </summary>
    Private Sub DragDropLabel_MouseRelease(sender As DevExpress.XtraEditors.LabelControl, e As EventArgs)
        RaiseEvent item_MouseRelease(sender, e)
    End Sub

    ''' <summary>
    ''' ItemId is updated before the event is raised, so handlers can already read the hovered
    ''' item's name.
    ''' </summary>
    Private Sub DragDropLabel_MouseEnter(sender As DevExpress.XtraEditors.LabelControl, e As EventArgs)
        ItemId = sender.Tag
        RaiseEvent item_MouseEnter(sender, e)
    End Sub

    Private Sub DragDropLabel_OnMouseLeave(sender As DevExpress.XtraEditors.LabelControl, e As EventArgs)
        RaiseEvent item_MouseLeave(sender, e)
    End Sub

    ''' <summary>
    ''' Resets the list's cursor to the arrow on every move over a row before forwarding the event.
    ''' </summary>
    Private Sub DragDropLabel_mouseMove(sender As DevExpress.XtraEditors.LabelControl, e As MouseEventArgs)
        Me.Cursor = Cursors.Arrow
        RaiseEvent item_MouseMove(sender, e)
    End Sub

    ''' <summary>
    ''' Only the left button sets MouseIsDown and raises item_Clicked; other buttons are ignored.
    ''' </summary>
    Private Sub DragDropLabel_MouseDown(sender As DevExpress.XtraEditors.LabelControl, e As MouseEventArgs)
        Select Case e.Button
            Case System.Windows.Forms.MouseButtons.Left
                MouseIsDown = True
                RaiseEvent item_Clicked(sender, e)
        End Select
    End Sub

    Private Sub DragDropLabel_DragEnter(sender As DevExpress.XtraEditors.LabelControl, e As DragEventArgs)
        ' The event is raised only when the dragged data contains a LabelControl, so other drag
        ' payloads produce no item_DragEnter.
        If (e.Data.GetDataPresent(GetType(DevExpress.XtraEditors.LabelControl))) Then
            RaiseEvent item_DragEnter(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Drops are forwarded without a type check, so listeners must check the payload themselves.
    ''' </summary>
    Private Sub DragDropLabel_DragDrop(sender As DevExpress.XtraEditors.LabelControl, e As DragEventArgs)
        RaiseEvent item_DragDrop(sender, e)
    End Sub

#End Region

End Class
End Namespace
