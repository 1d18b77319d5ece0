Partial Class ImageFinderForm
    Inherits Form

    Private ReadOnly _folders As New ListBox()
    Private ReadOnly _btnAddFolder As New Button()
    Private ReadOnly _btnRemoveFolder As New Button()
    Private ReadOnly _btnClearFolders As New Button()
    Private ReadOnly _chkSubfolders As New CheckBox()
    Private ReadOnly _rbExact As New RadioButton()
    Private ReadOnly _rbSimilar As New RadioButton()
    Private ReadOnly _numSimilarity As New NumericUpDown()

    Private ReadOnly _btnScan As New Button()
    Private ReadOnly _btnCancel As New Button()
    Private ReadOnly _progress As New ProgressBar()
    Private ReadOnly _lblStatus As New Label()
    Private ReadOnly _grid As New DataGridView()
    Private ReadOnly _preview As New PictureBox()
    Private ReadOnly _lblPreviewPath As New Label()
    Private ReadOnly _lblSummary As New Label()

    Private ReadOnly _btnAutoSelect As New Button()
    Private ReadOnly _btnClearSelection As New Button()
    Private ReadOnly _btnRecycle As New Button()
    Private ReadOnly _btnMove As New Button()
    Private ReadOnly _btnOpenFolder As New Button()
    Private ReadOnly _btnOpenImage As New Button()
    Private ReadOnly _btnDeletePermanent As New Button()
    Private ReadOnly _batchSize As New ComboBox()

    Private ReadOnly _btnChooseFolderLarge As New Button()
    Private ReadOnly _btnPause As New Button()
    Private ReadOnly _btnIgnoreGroup As New Button()

    Private ReadOnly _btnKeepSelected As New Button()
    Private ReadOnly _btnCompare As New Button()
    Private ReadOnly _btnExport As New Button()
    Private ReadOnly _btnExclusions As New Button()
    Private ReadOnly _keepRule As New ComboBox()
    Private ReadOnly _preferredFormat As New ComboBox()
    Private ReadOnly _lblScanned As New Label()
    Private ReadOnly _lblGroups As New Label()
    Private ReadOnly _lblDuplicates As New Label()
    Private ReadOnly _lblRecoverable As New Label()
    Private ReadOnly _menu As New MenuStrip()

End Class
