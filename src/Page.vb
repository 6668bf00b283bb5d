Option Strict On
Option Explicit On 

Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' One row of a page: an optional caption label, the control that shows the value, and the card
''' field that PopulateCard writes back to.
''' </summary>
Public Class PageLine
    Public Enum LabelStyleEnum
        None
        Beside
        Above
    End Enum

    Public Enum LineStyleEnum
        SingleLine
        MultiLine
        FullPage
    End Enum

    ''' <summary>
    ''' Stays None when the field has no caption, and InnerLabel is then Nothing; the layout code
    ''' only touches InnerLabel for Beside and Above.
    ''' </summary>
    Public LabelStyle As LabelStyleEnum = LabelStyleEnum.None
    Public ControlStyle As LineStyleEnum = LineStyleEnum.SingleLine

    Public InnerLabel As Label
    Public InnerControl As Windows.Forms.Control
    Public CardField As CardField
End Class

''' <summary>
''' The lines of a page, in the order Build lays them out.
''' </summary>
Public Class PageLineCollection
    Inherits CollectionBase

    Public Sub Add(ByVal line As PageLine)
        Me.InnerList.Add(line)
    End Sub

End Class

''' <summary>
''' Shows the fields of one template page of a card as a column of label and control rows. Build
''' creates the controls and positions them, UpdateLayout later only resizes them, and PopulateCard
''' copies the controls' text back into the card's fields, all driven by the same line collection.
''' </summary>
Public Class Page
    Inherits TabControl.TabPage

    ''' <summary>
    ''' Pixel sizes for the layout; for example a single-line row starting at y 4 ends at 22, and
    ''' the next row starts at 26.
    ''' </summary>
    Protected Const PAGE_PADDING As Integer = 4
    Protected Const SINGLELINE_HEIGHT As Integer = 18
    Protected Const MULTILINE_HEIGHT As Integer = 54
    Protected Const LINE_SPACING As Integer = 4
    Protected Const LABEL_HEIGHT As Integer = 14
    Protected Const LABEL_HORIZONTAL_SPACING As Integer = 4
    Protected Const LABEL_VERTICAL_SPACING As Integer = 2

    ''' <summary>
    ''' Read by Build to choose edit or read-only controls and whether empty fields are shown, so a
    ''' change takes effect only on the next Build.
    ''' </summary>
    Protected _Editable As Boolean = False
    Protected _Card As Card
    Protected _TemplatePage As TemplatePage
    Protected _PageLineCollection As New PageLineCollection()
    ''' <summary>
    ''' Widest caption in whole pixels, shared by every Beside label so their controls all start at
    ''' the same x.
    ''' </summary>
    Protected _LabelWidth As Integer = 0
    ''' <summary>
    ''' First control Build created, or Nothing when the page shows no fields.
    ''' </summary>
    Protected _FirstField As Windows.Forms.Control

    ' ----------------------------------------------------------------
    Public Sub New(ByVal card As Card, _
                   ByVal templatePage As TemplatePage)
        _Card = card
        _TemplatePage = templatePage
        ' The tab's title is taken from the template page.
        _Title = _TemplatePage.Title
        Me.BackColor = ApplicationStyleSheet.CardBackColor
    End Sub

    ' ----------------------------------------------------------------
    Public Property Editable() As Boolean
        Get
            Return _Editable
        End Get
        Set(ByVal Value As Boolean)
            _Editable = Value
        End Set
    End Property

    ' ----------------------------------------------------------------
    Public ReadOnly Property TemplatePage() As TemplatePage
        Get
            Return _TemplatePage
        End Get
    End Property

    ' ----------------------------------------------------------------
    Public ReadOnly Property FirstField() As Windows.Forms.Control
        Get
            Return _FirstField
        End Get
    End Property

    ' ----------------------------------------------------------------
    Public Sub PopulateCard()
        ' Only lines from the last Build are copied, so fields left out because they were empty
        ' keep their value.
        For Each line As PageLine In _PageLineCollection
            ' Note don't need to do any validation here as it is done at the
            ' individual field level (and we want to allow the user to create an
            ' invalid card, but just not save it to disk).
            line.CardField.Value = line.InnerControl.Text
        Next
    End Sub

    ' ----------------------------------------------------------------
    Public Sub Build()
        ' Build starts from nothing each time, so it can be called again after Editable changes.
        _PageLineCollection.Clear()
        ' The old labels and fields are disposed, which also takes them off the page.
        Do While Controls.Count > 0
            Controls(0).Dispose()
        Loop
        Controls.Clear()
        _FirstField = Nothing
        _LabelWidth = 0

        Dim staticField As TemplateField
        Dim currentLine As PageLine

        ' Fields keep the card's order; only those on this template page are shown, and in
        ' read-only mode only those with a value, so an empty field appears when editing but not
        ' when viewing.
        For Each currentField As CardField In _Card.Fields
            If currentField.Page = _TemplatePage.Name AndAlso (_Editable Or currentField.Value <> "") Then

                currentLine = New PageLine

                Dim fieldType As TemplateField.FieldType
                Dim fieldBorderStyle As TemplateField.BorderStyleEnum
                Dim caption, comboBoxList As String
                Dim multiline, [protected] As Boolean

                ' Get the necessary data (could be from a dynamic field, which
                ' doesn't know about the borderstyle, protected or (yet) list).
                If currentField.IsStatic Then
                    ' A static field missing from the template falls back to a plain single-line
                    ' text box with no caption.
                    staticField = _TemplatePage.Fields(currentField.Name)
                    If staticField Is Nothing Then
                        fieldType = TemplateField.FieldType.TextBox
                        fieldBorderStyle = TemplateField.BorderStyleEnum.Default
                        caption = ""
                        multiline = False
                        [protected] = False
                        comboBoxList = ""
                    Else
                        fieldType = staticField.Type
                        fieldBorderStyle = staticField.BorderStyle
                        caption = staticField.Caption
                        multiline = staticField.Multiline
                        [protected] = staticField.Protected
                        comboBoxList = staticField.List
                    End If
                Else
                    ' Dynamic fields carry no border style or list, so those get defaults; only
                    ' the Text and Link types are mapped to a control type.
                    Dim dynamicCardField As DynamicField = CType(currentField, DynamicField)
                    Select Case dynamicCardField.Type
                        Case DynamicField.DynamicFieldType.Text
                            fieldType = TemplateField.FieldType.TextBox
                        Case DynamicField.DynamicFieldType.Link
                            fieldType = TemplateField.FieldType.Link
                    End Select
                    fieldBorderStyle = TemplateField.BorderStyleEnum.Default
                    caption = dynamicCardField.Caption
                    multiline = dynamicCardField.Multiline
                    [protected] = dynamicCardField.Protected
                    comboBoxList = ""
                End If

                ' Determine the control style.
                currentLine.ControlStyle = PageLine.LineStyleEnum.SingleLine
                ' Only text boxes become MultiLine; a multiline combo box or link keeps a
                ' single-line control.
                If fieldType = TemplateField.FieldType.TextBox And multiline Then
                    currentLine.ControlStyle = PageLine.LineStyleEnum.MultiLine
                End If

                ' Create the control and label.
                Dim fieldControl As Windows.Forms.Control
                If _Editable Then
                    fieldControl = BuildEditControl(fieldType, multiline, comboBoxList)
                Else
                    fieldControl = BuildReadOnlyControl(fieldType, fieldBorderStyle, multiline, [protected])
                End If

                ' Without a caption no label is created and LabelStyle stays None.
                If caption <> "" Then

                    ' Default looks at the field's multiline flag rather than the control style,
                    ' so a multiline combo box gets its label above a single-line control.
                    Select Case Settings.CurrentSettings.LabelLocation
                        Case Settings.LabelLocationEnum.Default
                            If multiline Then
                                currentLine.LabelStyle = PageLine.LabelStyleEnum.Above
                            Else
                                currentLine.LabelStyle = PageLine.LabelStyleEnum.Beside
                            End If
                        Case Settings.LabelLocationEnum.Beside
                            currentLine.LabelStyle = PageLine.LabelStyleEnum.Beside
                        Case Settings.LabelLocationEnum.Above
                            currentLine.LabelStyle = PageLine.LabelStyleEnum.Above
                    End Select

                    Dim captionLabel As New Label
                    captionLabel.Text = caption
                    captionLabel.ForeColor = ApplicationStyleSheet.CardLabelForeColor
                    captionLabel.BackColor = ApplicationStyleSheet.CardBackColor
                    captionLabel.Font = ApplicationStyleSheet.CardLabelFont
                    Me.Controls.Add(captionLabel)
                    currentLine.InnerLabel = captionLabel
                End If

                ' Add the control
                fieldControl.Text = currentField.Value
                currentLine.CardField = currentField
                ' Focus scrolls the control into view through the parent tab control.
                AddHandler fieldControl.GotFocus, New EventHandler(AddressOf ControlGotFocusHandler)
                Me.Controls.Add(fieldControl)
                currentLine.InnerControl = fieldControl
                If _FirstField Is Nothing Then _FirstField = fieldControl

                ' Add it to the list of page lines.
                _PageLineCollection.Add(currentLine)
            End If
        Next

        ' See if we want to expand the last line.
        If Not currentLine Is Nothing Then
            ' currentLine is Nothing when no field was shown. Only the last row can become
            ' FullPage and stretch to the bottom of the tab page; a multiline row elsewhere keeps
            ' its fixed height.
            If currentLine.ControlStyle = PageLine.LineStyleEnum.MultiLine Then
                currentLine.ControlStyle = PageLine.LineStyleEnum.FullPage
            End If
        End If

        ' Get label width
        Dim labelGraphics As Graphics = Me.CreateGraphics()
        ' Each caption is measured in the label font and rounded up, so a width of 57.3 becomes
        ' 58.
        For Each currentLine In _PageLineCollection
            If Not currentLine.InnerLabel Is Nothing Then
                Dim labelSize As SizeF = labelGraphics.MeasureString(currentLine.InnerLabel.Text, ApplicationStyleSheet.CardLabelFont)
                If _LabelWidth < labelSize.Width Then
                    _LabelWidth = CInt(Math.Ceiling(labelSize.Width))
                End If
            End If
        Next
        labelGraphics.Dispose()


        ' Layout the controls or fields.
        Dim y As Integer = PAGE_PADDING
        ' y holds the top of the next row, starting at PAGE_PADDING.
        For Each currentLine In _PageLineCollection
            ' Example with label width 60 and client width 240: a Beside label sits at (4, y)
            ' sized 60 by 18, and its control starts at x 68 with width 240 - 8 - 60 - 4 = 168.
            Select Case currentLine.LabelStyle
                Case PageLine.LabelStyleEnum.None
                    currentLine.InnerControl.Location = New Point(PAGE_PADDING, y)
                    ' A row without a label spans the client width less padding on both sides.
                    currentLine.InnerControl.Width = Me.ClientSize.Width - PAGE_PADDING * 2
                Case PageLine.LabelStyleEnum.Beside
                    currentLine.InnerLabel.Location = New Point(PAGE_PADDING, y)
                    currentLine.InnerLabel.Size = New Size(_LabelWidth, SINGLELINE_HEIGHT)
                    currentLine.InnerControl.Location = New Point(PAGE_PADDING + _LabelWidth + LABEL_HORIZONTAL_SPACING, y)
                    currentLine.InnerControl.Width = Me.ClientSize.Width - PAGE_PADDING * 2 - _LabelWidth - LABEL_HORIZONTAL_SPACING
                Case PageLine.LabelStyleEnum.Above
                    currentLine.InnerLabel.Location = New Point(PAGE_PADDING, y)
                    currentLine.InnerLabel.Size = New Size(Me.ClientSize.Width - PAGE_PADDING * 2, LABEL_HEIGHT)
                    ' An Above label pushes the control down by 14 + 2 = 16 pixels, so a
                    ' single-line row with one ends 34 pixels below its top.
                    currentLine.InnerControl.Location = New Point(PAGE_PADDING, y + LABEL_HEIGHT + LABEL_VERTICAL_SPACING)
                    currentLine.InnerControl.Width = Me.ClientSize.Width - PAGE_PADDING * 2
            End Select

            Select Case currentLine.ControlStyle
                Case PageLine.LineStyleEnum.SingleLine
                    currentLine.InnerControl.Height = SINGLELINE_HEIGHT
                    ' Bottom already includes any label offset, so the next row starts four pixels
                    ' below this control.
                    y = currentLine.InnerControl.Bottom + LINE_SPACING
                Case PageLine.LineStyleEnum.MultiLine
                    currentLine.InnerControl.Height = MULTILINE_HEIGHT
                    y = currentLine.InnerControl.Bottom + LINE_SPACING
                ' A FullPage row fills down to the tab page height minus padding and leaves y at
                ' its top, so PreferredHeight ends at that row's top.
                Case PageLine.LineStyleEnum.FullPage
                    currentLine.InnerControl.Height = _
                        ParentTabControl.TabPageHeight - currentLine.InnerControl.Location.Y - PAGE_PADDING
            End Select
        Next

        ' Set the PreferredHeight (used to scroll the page into view).
        PreferredHeight = y
    End Sub

    ' ----------------------------------------------------------------
    Protected Function BuildReadOnlyControl(ByVal fieldType As TemplateField.FieldType, _
                                            ByVal fieldBorderStyle As TemplateField.BorderStyleEnum, _
                                            ByVal fieldMultiline As Boolean, _
                                            ByVal fieldProtected As Boolean) As Windows.Forms.Control

        ' Every read-only control is a TextControl subtype, so the shared colour, border and
        ' Protected settings below apply to each.
        Dim readOnlyControl As ReadOnlyControls.TextControl

        ' Determine the control style.
        Select Case fieldType
            ' Each type gets its own border: multiline text a box, single-line text and combo box
            ' an underline, link none.
            Case TemplateField.FieldType.TextBox
                If fieldMultiline Then
                    readOnlyControl = New ReadOnlyControls.ScrollableTextBox
                    readOnlyControl.BorderStyle = ReadOnlyControls.TextControl.BorderStyleEnum.Box
                Else
                    readOnlyControl = New ReadOnlyControls.TextBox
                    readOnlyControl.BorderStyle = ReadOnlyControls.TextControl.BorderStyleEnum.Underline
                End If
                readOnlyControl.ForeColor = ApplicationStyleSheet.CardFieldForeColor
                readOnlyControl.Font = ApplicationStyleSheet.CardFieldFont

            Case TemplateField.FieldType.ComboBox
                readOnlyControl = New ReadOnlyControls.ComboBox
                readOnlyControl.BorderStyle = ReadOnlyControls.TextControl.BorderStyleEnum.Underline
                readOnlyControl.ForeColor = ApplicationStyleSheet.CardFieldForeColor
                readOnlyControl.Font = ApplicationStyleSheet.CardFieldFont

            Case TemplateField.FieldType.Link
                readOnlyControl = New ReadOnlyControls.Link
                readOnlyControl.BorderStyle = ReadOnlyControls.TextControl.BorderStyleEnum.None
                readOnlyControl.ForeColor = ApplicationStyleSheet.CardLinkForeColor
                readOnlyControl.Font = ApplicationStyleSheet.CardLinkFont

        End Select

        readOnlyControl.BackColor = ApplicationStyleSheet.CardBackColor
        readOnlyControl.BorderColor = ApplicationStyleSheet.CardFieldBorderColor
        readOnlyControl.FocusColor = ApplicationStyleSheet.CardHighlightColor

        ' A template border style replaces the per-type choice; Default matches no case and keeps
        ' it.
        Select Case fieldBorderStyle
            Case TemplateField.BorderStyleEnum.Underline
                readOnlyControl.BorderStyle = ReadOnlyControls.TextControl.BorderStyleEnum.Underline
            Case TemplateField.BorderStyleEnum.Box
                readOnlyControl.BorderStyle = ReadOnlyControls.TextControl.BorderStyleEnum.Box
            Case TemplateField.BorderStyleEnum.None
                readOnlyControl.BorderStyle = ReadOnlyControls.TextControl.BorderStyleEnum.None
        End Select

        ' Edit controls built by BuildEditControl never receive this flag.
        readOnlyControl.Protected = fieldProtected


        Return readOnlyControl
    End Function

    ' ----------------------------------------------------------------
    Protected Function BuildEditControl(ByVal fieldType As TemplateField.FieldType, _
                                        ByVal fieldMultiline As Boolean, _
                                        ByVal fieldComboBoxList As String) As Windows.Forms.Control

        ' Edit controls take only the type, multiline flag and list; border style and Protected do
        ' not reach them.
        Dim editControl As Windows.Forms.Control

        Select Case fieldType
            Case TemplateField.FieldType.TextBox
                If fieldMultiline Then
                    editControl = New EditControls.ScrollableTextBox
                Else
                    editControl = New EditControls.TextBox
                End If
                editControl.ForeColor = ApplicationStyleSheet.CardFieldForeColor
                editControl.Font = ApplicationStyleSheet.CardFieldFont

            Case TemplateField.FieldType.ComboBox
                editControl = New EditControls.ComboBox()
                editControl.ForeColor = ApplicationStyleSheet.CardFieldForeColor
                editControl.Font = ApplicationStyleSheet.CardFieldFont
                ' The list is split on semicolons, so "Home;Work" gives two items.
                CType(editControl, EditControls.ComboBox).Populate(fieldComboBoxList.Split(";"c))

            Case TemplateField.FieldType.Link
                editControl = New EditControls.Link
                editControl.ForeColor = ApplicationStyleSheet.CardLinkForeColor
                editControl.Font = ApplicationStyleSheet.CardLinkFont

        End Select

        ' Every edit control gets the highlight colour as background, where read-only ones use the
        ' card background.
        editControl.BackColor = ApplicationStyleSheet.CardHighlightColor

        Return editControl
    End Function

    ' ----------------------------------------------------------------
    Protected Sub ControlGotFocusHandler(ByVal sender As Object, ByVal e As EventArgs)
        ' Scroll the control into view.
        ParentTabControl.EnsureVisible(CType(sender, Windows.Forms.Control))
    End Sub

    ' ----------------------------------------------------------------
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        ' The base handler always runs; relayout is then skipped while _SuspendLayout is set.
        MyBase.OnResize(e)

        If _SuspendLayout Then Exit Sub

        ' The panel has been resized, so re-layout our controls.
        UpdateLayout()
    End Sub

    ' ----------------------------------------------------------------
    Public Overrides Sub UpdateLayout()
        ' Resizes without moving: positions stay where Build put them, so only widths follow the
        ' new ClientSize, and a FullPage row recomputes its height from its current top. One Size
        ' value is reused, and each known style sets both parts before it is applied.
        Dim controlSize As Size
        For Each currentLine As PageLine In _PageLineCollection
            Select Case currentLine.LabelStyle
                Case PageLine.LabelStyleEnum.None
                    controlSize.Width = Me.ClientSize.Width - PAGE_PADDING * 2
                Case PageLine.LabelStyleEnum.Beside
                    currentLine.InnerLabel.Size = New Size(_LabelWidth, SINGLELINE_HEIGHT)
                    controlSize.Width = Me.ClientSize.Width - PAGE_PADDING * 2 - _LabelWidth - LABEL_HORIZONTAL_SPACING
                Case PageLine.LabelStyleEnum.Above
                    currentLine.InnerLabel.Size = New Size(Me.ClientSize.Width - PAGE_PADDING * 2, LABEL_HEIGHT)
                    controlSize.Width = Me.ClientSize.Width - PAGE_PADDING * 2
            End Select

            Select Case currentLine.ControlStyle
                Case PageLine.LineStyleEnum.SingleLine
                    controlSize.Height = SINGLELINE_HEIGHT
                Case PageLine.LineStyleEnum.MultiLine
                    controlSize.Height = MULTILINE_HEIGHT
                Case PageLine.LineStyleEnum.FullPage
                    ' Uses the same formula as Build, so a FullPage row always reaches the same
                    ' distance from the bottom of the tab page.
                    controlSize.Height = ParentTabControl.TabPageHeight - currentLine.InnerControl.Location.Y - PAGE_PADDING
            End Select

            currentLine.InnerControl.Size = controlSize
        Next
    End Sub

End Class
