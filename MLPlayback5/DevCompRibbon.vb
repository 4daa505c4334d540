' Adjusts a ribbon's template parts after construction: the application menu no longer closes on
' double-click, the panel border gets a one-pixel thickness, and the title content inside the
' ribbon's background chrome is optionally collapsed.
Imports DevComponents.WpfRibbon

Friend Module DevCompRibbon

	Private _ColorsSetup As Boolean
	Friend Sub SetupRibbon(ribbon As Ribbon, removeTitle As Boolean)
		If Not _ColorsSetup Then
			_ColorsSetup = True
		End If
		If ribbon.ApplicationMenu IsNot Nothing Then
			ribbon.ApplicationMenu.DoubleClickClose = False
		End If
		Dim border = TryCast(ribbon.Template.FindName("PART_RibbonPanelBorder", ribbon), RibbonBorder)
		If border IsNot Nothing Then
			border.BorderThickness = New Windows.Thickness(1)
		End If
		Dim panel = TryCast(ribbon.Template.FindName("PART_RCP", ribbon), RibbonContentPanel)
		If panel IsNot Nothing Then
			' Only the first background chrome child is examined, and the loop stops there whether
			' or not a title panel is found.
			For Each item As Windows.UIElement In panel.Children
				If TypeOf item Is RibbonBackgroundChrome Then
					If Not removeTitle Then
						Exit For
					End If
					Dim tp = TryCast(CType(item, RibbonBackgroundChrome).Template.FindName("PART_TitleContent", CType(item, RibbonBackgroundChrome)), TitlePanel)
					If tp Is Nothing Then
						Exit For
					End If
					tp.Visibility = Windows.Visibility.Collapsed
					Return
				End If
			Next
		End If
	End Sub

End Module
