''' <summary>
''' A user control for one DimCodeList, showing its name, the chosen filters and a button to open a
''' filter dialog. Clicking the button raises OpenDialogEvent with the list's id, description and
''' position less one. The host then sends text back through the public update methods, which can be
''' called from any thread.
''' </summary>
Public Class ucDimension

#Region "Events and Delegates"
    Public Event FillDimensionEvent(ByVal dimLabel As String, ByVal dimId As String)
    Public Event OpenDialogEvent(ByVal dimId As String, ByVal dimName As String, ByVal dimPosition As Integer)

#End Region

    Public dimCodeList As DimCodeList

    Public Sub New(ByRef rDimensionObject As DimCodeList)

        InitializeComponent()
        ' The control's Name is set to the list id, so each instance carries that id.
        Me.Name = rDimensionObject.id
        dimCodeList = rDimensionObject

    End Sub


#Region "Public methods"

    Public Sub UpdateDimensionsLabel(lblText As String)

        If lblDimensionName.InvokeRequired Then
            ' Off the UI thread, this re-enters the method through Invoke so the label is set on
            ' its owning thread.
            Me.Invoke(Sub() UpdateDimensionsLabel(lblText))
        Else
            lblDimensionName.Text = lblText
            toolTipDimName.SetToolTip(lblDimensionName, lblText)
        End If

    End Sub

    Public Sub DisableButton()

        If btnOpen.InvokeRequired Then
            Me.Invoke(Sub() DisableButton())
        Else
            ' The label takes the hidden button's width: 120 plus 30 gives 150.
            lblDimensionName.Width = lblDimensionName.Width + btnOpen.Width
            btnOpen.Visible = False
        End If

    End Sub

    Public Sub UpdateLblSelectedFilters(lblText As String)

        If lblSelectedFilters.InvokeRequired Then
            Me.Invoke(Sub() UpdateLblSelectedFilters(lblText))
        Else
            lblSelectedFilters.Text = lblText
            toolTipSelectedFilters.SetToolTip(lblSelectedFilters, lblText)
        End If

    End Sub

#End Region


    Private Sub btnOpenFilterDialog_Click(sender As Object, e As EventArgs) Handles btnOpen.Click
        ' A pos of 1 arrives as 0.
        RaiseEvent OpenDialogEvent(dimCodeList.id, dimCodeList.desc, dimCodeList.pos - 1)
    End Sub

    Private Sub Panel1_SizeChanged(sender As Object, e As EventArgs) Handles Panel1.SizeChanged
        ConfigureLabelMaxWidth(lblSelectedFilters, Panel1)
    End Sub

    Private Sub Panel2_SizeChanged(sender As Object, e As EventArgs)

        lblDimensionName.AutoEllipsis = True
        ' Keeps the name 50 pixels clear of the button: a panel of 300 and a button of 30 cap it
        ' at 220.
        lblDimensionName.MaximumSize = New Size(Panel2.Width - btnOpen.Width - 50, lblDimensionName.Height)
        lblDimensionName.Width = lblDimensionName.MaximumSize.Width

    End Sub

    Public Sub ToggleOpenDialogButton()

        ' This flips the state rather than setting it, and unlike the update methods it does not
        ' marshal to the UI thread.
        btnOpen.Enabled = Not btnOpen.Enabled

    End Sub

    Private Sub ConfigureLabelMaxWidth(label As Label, panel As Panel)


        label.MaximumSize = New Size(panel.Width, label.Height)
        label.Width = label.MaximumSize.Width
        label.AutoEllipsis = True


    End Sub



End Class
