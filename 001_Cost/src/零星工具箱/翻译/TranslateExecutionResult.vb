Namespace 零星工具箱.翻译
''' <summary>
''' 描述翻译执行完成后的结果，以及应当向用户展示的最终消息语义。
''' </summary>
Public Class TranslateExecutionResult
    ''' <summary>
    ''' 获取或设置翻译是否整体成功完成。
    ''' </summary>
    Public Property IsSuccess As Boolean

    ''' <summary>
    ''' 获取或设置翻译是否被用户主动取消。
    ''' </summary>
    Public Property IsCanceled As Boolean

    ''' <summary>
    ''' 获取或设置已经翻译成功的单元格数量。
    ''' </summary>
    Public Property TranslatedCount As Integer

    ''' <summary>
    ''' 获取或设置因为目标列已有内容或内容不符合条件而跳过的单元格数量。
    ''' </summary>
    Public Property SkippedCount As Integer

    ''' <summary>
    ''' 获取或设置翻译失败的单元格数量。
    ''' </summary>
    Public Property FailedCount As Integer

    ''' <summary>
    ''' 获取或设置通过本地词典翻译的单元格数量。
    ''' </summary>
    Public Property LocalTranslatedCount As Integer

    ''' <summary>
    ''' 获取或设置需要展示给用户的完整消息文本。
    ''' </summary>
    Public Property Message As String = ""

    ''' <summary>
    ''' 获取或设置消息框标题，一般显示为“翻译”。
    ''' </summary>
    Public Property Caption As String = "翻译"

    ''' <summary>
    ''' 获取或设置最终消息的语义级别，供 UI 层映射成实际图标或弹窗样式。
    ''' </summary>
    Public Property MessageKind As TranslateMessageKind = TranslateMessageKind.Information

    ''' <summary>
    ''' 获取当前结果是否需要通过弹窗告知用户。
    ''' </summary>
    Public ReadOnly Property HasMessage() As Boolean
        Get
            ' A message that is empty or only whitespace counts as no message, so callers skip the
            ' popup entirely; a Fail result built from such text is never displayed.
            Return Not String.IsNullOrWhiteSpace(Message)
        End Get
    End Property

    ''' <summary>
    ''' 创建一个表示翻译完成的结果对象，并根据失败数量自动生成成功或警告消息。
    ''' </summary>
    Public Shared Function Success(ByVal translated As Integer,
                                   ByVal skipped As Integer,
                                   ByVal failed As Integer,
                                   ByVal writeModeText As String,
                                   Optional ByVal failureSummary As String = "",
                                   Optional ByVal localTranslated As Integer = 0) As TranslateExecutionResult
        ' IsSuccess and MessageKind both depend only on failed being zero. For example, translated
        ' 10, skipped 2 and failed 1 gives IsSuccess False and Warning even though the run
        ' finished; IsCanceled stays False on this path.
        Dim result As New TranslateExecutionResult() With {
            .IsSuccess = (failed = 0),
            .TranslatedCount = translated,
            .SkippedCount = skipped,
            .FailedCount = failed,
            .LocalTranslatedCount = localTranslated,
            .MessageKind = If(failed = 0, TranslateMessageKind.Information, TranslateMessageKind.Warning),
            .Caption = "翻译"
        }

        ' With zero failures the failure line is left out, and failureSummary is ignored
        ' completely, even when the caller passes one.
        If failed = 0 Then
            ' Lines are joined with Environment.NewLine in a fixed order: translated, local
            ' dictionary, skipped, then the write mode text exactly as the caller supplied it.
            result.Message = "选区翻译完成。" & Environment.NewLine &
                "已翻译：" & translated.ToString() & " 个" & Environment.NewLine &
                "本地词典：" & localTranslated.ToString() & " 个" & Environment.NewLine &
                "跳过：" & skipped.ToString() & " 个" & Environment.NewLine &
                "写入方式：" & writeModeText
        Else
            ' The partial-failure text drops the write mode line and adds a failure count. A
            ' reason line appears only when failureSummary has non-whitespace text; with an empty
            ' summary, "失败：1 个" is followed directly by the retry hint.
            result.Message = "选区翻译完成，部分单元格失败。" & Environment.NewLine &
                "已翻译：" & translated.ToString() & " 个" & Environment.NewLine &
                "本地词典：" & localTranslated.ToString() & " 个" & Environment.NewLine &
                "跳过：" & skipped.ToString() & " 个" & Environment.NewLine &
                "失败：" & failed.ToString() & " 个" & Environment.NewLine &
                If(String.IsNullOrWhiteSpace(failureSummary), "", "原因：" & failureSummary & Environment.NewLine) &
                "失败单元格已保留原文，可稍后重试。"
        End If

        Return result
    End Function

    ''' <summary>
    ''' 创建一个表示用户主动取消任务的结果对象。
    ''' </summary>
    Public Shared Function Canceled(ByVal translated As Integer,
                                    ByVal skipped As Integer,
                                    ByVal failed As Integer) As TranslateExecutionResult
        ' Cancellation always yields IsSuccess False and Warning. LocalTranslatedCount keeps its
        ' default of zero and is not part of the message, so a canceled run never reports the
        ' local-dictionary count.
        Return New TranslateExecutionResult() With {
            .IsSuccess = False,
            .IsCanceled = True,
            .TranslatedCount = translated,
            .SkippedCount = skipped,
            .FailedCount = failed,
            .Caption = "翻译",
            .MessageKind = TranslateMessageKind.Warning,
            .Message = "已取消翻译。" & Environment.NewLine &
                "已翻译：" & translated.ToString() & " 个" & Environment.NewLine &
                "跳过：" & skipped.ToString() & " 个" & Environment.NewLine &
                "失败：" & failed.ToString() & " 个"
        }
    End Function

    ''' <summary>
    ''' 创建一个表示执行前校验失败或直接报错的结果对象。
    ''' </summary>
    Public Shared Function Fail(ByVal message As String, Optional ByVal caption As String = "翻译") As TranslateExecutionResult
        ' Fail leaves every count at zero, so TranslatedCount is 0. Caption is copied as given; if
        ' a caller passes Nothing, ShowOwnedMessage later substitutes "翻译".
        Return New TranslateExecutionResult() With {
            .IsSuccess = False,
            .Caption = caption,
            .MessageKind = TranslateMessageKind.Error,
            .Message = message
        }
    End Function
End Class
End Namespace
