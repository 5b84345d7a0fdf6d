Imports System.Activities.Presentation
Imports System.Activities.Statements
'' <summary>
'' 非同期タスク実行アクティビティ
'' </summary>
Partial Public Class AsyncTaskActivityDesigner


End Class
