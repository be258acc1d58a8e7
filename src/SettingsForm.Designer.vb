Partial Class SettingsForm
    Inherits System.Windows.Forms.Form

    ' General page
    Private ReadOnly _startup As CheckBox
    Private ReadOnly _inTray, _inTaskbar, _inBoth As RadioButton
    Private ReadOnly _clickMenu, _clickManager As RadioButton
    Private ReadOnly _onClose As ComboBox
    Private ReadOnly _hotKey As CheckBox, _hotKeyModifiers, _hotKeyKey As ComboBox
    Private ReadOnly _notifications, _autoUpdates As CheckBox
    Private ReadOnly _appearance As ComboBox

    ' Menu page
    Private ReadOnly _icons As CheckBox, _iconSize As ComboBox
    Private ReadOnly _sort As ComboBox
    Private ReadOnly _search, _searchAsYouType As CheckBox, _searchAt As ComboBox
    Private ReadOnly _showHiddenFiles, _foldersFirst As CheckBox

    ' Installed Apps and Folders pages
    Private ReadOnly _placement, _grouping As ComboBox
    Private ReadOnly _store, _suggestNewApps As CheckBox
    Private ReadOnly _placesAt As ComboBox
    Private ReadOnly _placesContents As CheckBox
    Private ReadOnly _appCount As Label
    Private ReadOnly _apply As Button
    Private ReadOnly _tips As New ToolTip With {.AutoPopDelay = 15000}
    Private ReadOnly _tabs As TabControl

End Class
