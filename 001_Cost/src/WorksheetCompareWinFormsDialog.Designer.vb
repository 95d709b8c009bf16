Partial Class WorksheetCompareWinFormsDialog
    Inherits System.Windows.Forms.Form

    Private lblOldSheet As System.Windows.Forms.Label
    Private cboOldWorkbook As System.Windows.Forms.ComboBox
    Private cboOldSheet As System.Windows.Forms.ComboBox
    Private _sectionOld As System.Windows.Forms.Panel
    Private _btnAddOldSheet As System.Windows.Forms.Button
    Private _extraScrollOld As System.Windows.Forms.Panel
    Private lblNewSheet As System.Windows.Forms.Label
    Private cboNewWorkbook As System.Windows.Forms.ComboBox
    Private cboNewSheet As System.Windows.Forms.ComboBox
    Private _sectionNew As System.Windows.Forms.Panel
    Private _btnAddNewSheet As System.Windows.Forms.Button
    Private _extraScrollNew As System.Windows.Forms.Panel
    Private rdoContentCompare As System.Windows.Forms.RadioButton
    Private rdoPriceCompare As System.Windows.Forms.RadioButton
    Private chkHighlightInPlace As System.Windows.Forms.CheckBox
    Private chkOutputToNewSheet As System.Windows.Forms.CheckBox
    Private _sectionOptions As System.Windows.Forms.Panel
    Private chkIgnoreTrimSpaces As System.Windows.Forms.CheckBox
    Private chkIgnoreCase As System.Windows.Forms.CheckBox
    Private chkIgnoreNumPrecision As System.Windows.Forms.CheckBox
    Private chkIgnoreEmptyRows As System.Windows.Forms.CheckBox
    Private chkDeleteEmptyColumns As System.Windows.Forms.CheckBox
    Private chkUnmergeBeforeCompare As System.Windows.Forms.CheckBox
    Private chkSmartStructureCompare As System.Windows.Forms.CheckBox
    Private _sectionMatch As System.Windows.Forms.Panel
    Private lblMatchSectionTitle As System.Windows.Forms.Label
    Private lblKeyHint As System.Windows.Forms.Label
    Private txtKeyColumn As System.Windows.Forms.TextBox
    Private lblOldPriceColumn As System.Windows.Forms.Label
    Private txtOldPriceColumn As System.Windows.Forms.TextBox
    Private lblNewPriceColumn As System.Windows.Forms.Label
    Private txtNewPriceColumn As System.Windows.Forms.TextBox
    Private txtOldStartCol As System.Windows.Forms.TextBox
    Private txtOldEndCol As System.Windows.Forms.TextBox
    Private txtOldHeaderRow As System.Windows.Forms.TextBox
    Private txtNewStartCol As System.Windows.Forms.TextBox
    Private txtNewEndCol As System.Windows.Forms.TextBox
    Private txtNewHeaderRow As System.Windows.Forms.TextBox
    Private chkSameRange As System.Windows.Forms.CheckBox
    Private btnBrowseOld As System.Windows.Forms.Button
    Private btnBrowseNew As System.Windows.Forms.Button
    Private btnRefreshOld As System.Windows.Forms.Button
    Private btnRefreshNew As System.Windows.Forms.Button
    Private btnCompare As System.Windows.Forms.Button
    Private _sectionUsage As System.Windows.Forms.Panel

End Class
