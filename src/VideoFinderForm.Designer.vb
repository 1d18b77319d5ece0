Partial Class VideoFinderForm

    Private ReadOnly _folders As New ListBox
    Private ReadOnly _includeSubfolders As New CheckBox
    Private ReadOnly _batchSize As New ComboBox
    Private ReadOnly _btnAddFolder As New Button
    Private ReadOnly _btnRemoveFolder As New Button
    Private ReadOnly _btnScan As New Button
    Private ReadOnly _btnCancel As New Button
    Private ReadOnly _btnSelectDuplicates As New Button
    Private ReadOnly _btnClearChecks As New Button
    Private ReadOnly _btnRecycle As New Button
    Private ReadOnly _btnDeletePermanent As New Button
    Private ReadOnly _btnMove As New Button
    Private ReadOnly _btnOpenLocation As New Button
    Private ReadOnly _grid As New DataGridView
    Private ReadOnly _status As New Label
    Private ReadOnly _summary As New Label
    Private ReadOnly _progress As New ProgressBar

End Class
