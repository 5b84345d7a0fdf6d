Imports System.Activities.Presentation.Toolbox

''' <summary>
''' 004のメインウインドウに、このプログラムの独自アクティビティを加える
''' </summary>
Partial Class MainWindow

    ''' <summary>
    ''' 独自アクティビティのデザイナー、アイコン、プロパティ表示名を登録する
    ''' </summary>
    Private Sub RegisterCustomActivities()
        ' Each instance is created only to call Register and is then dropped; only that call's
        ' side effects remain.
        Call New CommentOutActivity().Register()
        Call New MessageBoxActivity().Register()
        Call New BookmarkActivity().Register()
        Call New ReadKeyActivity().Register()
        Call New ZipCompressActivity().Register()
        Call New AsyncTaskActivity().Register()
    End Sub

    ''' <summary>
    ''' 独自アクティビティをToolboxに設定する
    ''' </summary>
    Private Sub LoadCustomActivities(tb As ToolboxControl)
        ' The category just added is the last one in Categories, which is why the With block can
        ' reach it at index Count - 1.
        tb.Categories.Add(New ToolboxCategory("カスタム"))
        With tb.Categories(tb.Categories.Count - 1)
            ' These are the six types registered in RegisterCustomActivities, in the same order,
            ' each paired with the name passed for its toolbox entry.
            .Add(CreateToolboxItemWrapper(GetType(CommentOutActivity), "CommentOut"))
            .Add(CreateToolboxItemWrapper(GetType(MessageBoxActivity), "MessageBox"))
            .Add(CreateToolboxItemWrapper(GetType(BookmarkActivity), "Bookmark"))
            .Add(CreateToolboxItemWrapper(GetType(ReadKeyActivity), "ReadKey"))
            .Add(CreateToolboxItemWrapper(GetType(ZipCompressActivity), "ZipCompress"))
            .Add(CreateToolboxItemWrapper(GetType(AsyncTaskActivity), "AsyncTask"))
        End With
    End Sub

End Class
