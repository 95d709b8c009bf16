Partial Class TranslateProgressDialog
    Inherits Form

    Private ReadOnly _progressBar As ProgressBar
    Private ReadOnly _titleLabel As Label
    Private ReadOnly _countLabel As Label
    Private ReadOnly _statusLabel As Label
    Private ReadOnly _animationTimer As Timer
End Class
