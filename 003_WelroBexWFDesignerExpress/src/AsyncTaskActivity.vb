Imports System
Imports System.Activities
Imports System.ComponentModel
Imports System.Threading.Tasks
Imports Microsoft.VisualBasic.Activities
Imports System.Activities.Presentation.Metadata
Imports System.Activities.Core.Presentation
Imports System.Collections.Generic
Imports System.Windows

''' <summary>
''' Runs Body.Handler as a separate workflow on a Task thread, passing in the values visible from
''' the surrounding scope.
''' </summary>
Public Class AsyncTaskActivity
    Inherits AsyncCodeActivity
    Implements IRegisterMetadata

    ''' <summary>
    ''' Initialised here so Body itself is never Nothing, although its Handler may be.
    ''' </summary>
    <Browsable(False)> _
    Public Property Body As New ActivityAction

    ''' <summary>
    ''' The Task is returned as the IAsyncResult, and state is given to StartNew so that AsyncState
    ''' matches what AsyncCodeActivity passed in.
    ''' </summary>
    Protected Overrides Function BeginExecute(context As AsyncCodeActivityContext, callback As AsyncCallback, state As Object) As IAsyncResult
        'Create a dynamic activity.
        Dim implementation As Activity = CreateDynamicActivity(context)

        'Gets arguments and variables to pass in to the dynamic activity.
        Dim argsAndVars As IDictionary(Of String, Object) = GetArgumentsAndVariables(context)

        'Schedule the dynamic activity in a task.
        Dim result = Task.Factory.StartNew(Function(ignore) WorkflowInvoker.Invoke(implementation, argsAndVars) _
            , state _
        )

        'Sets up the completion callback. EndExecute() then only rethrows an exception of the
        'child workflow.
        result.ContinueWith(Sub(t) callback(t))

        'Return result.
        Return result
    End Function

    ''' <summary>
    ''' The outputs of WorkflowInvoker.Invoke are not read, so nothing flows back into the parent
    ''' workflow.
    ''' </summary>
    Protected Overrides Sub EndExecute(context As AsyncCodeActivityContext, result As IAsyncResult)
        Dim t As Task = DirectCast(result, Task)
        If t.IsFaulted Then Throw t.Exception.InnerException
    End Sub

    ''' <summary>
    ''' Keys must match the property names built in CreateDynamicActivity so each value binds to its
    ''' input. Dictionary.Add throws on a duplicate name.
    ''' </summary>
    Private Function GetArgumentsAndVariables(context As AsyncCodeActivityContext) As IDictionary(Of String, Object)
        Dim argAndVar = New Dictionary(Of String, Object)

        'Copies public properties to the arg/var list.
        For Each descriptor As System.ComponentModel.PropertyDescriptor In context.DataContext.GetProperties()
            argAndVar.Add(descriptor.Name, descriptor.GetValue(context.DataContext))
        Next

        'Return the list.
        Return argAndVar
    End Function


    ''' <summary>
    ''' Each data-context property becomes an input of the same name. For example, an Integer
    ''' variable "count" becomes a property "count" of type InArgument(Of Integer).
    ''' </summary>
    Private Function CreateDynamicActivity(context As AsyncCodeActivityContext) As Activity
        'Create the new dynamic activity.
        Dim dynamicActivity As DynamicActivity = New DynamicActivity()

        'Copies the public properties to dynamic activity properties.
        For Each descriptor As System.ComponentModel.PropertyDescriptor In context.DataContext.GetProperties()
            Dim dap = New DynamicActivityProperty() With _
            { _
                .Name = descriptor.Name, _
                .Type = GetType(InArgument(Of )).MakeGenericType(descriptor.PropertyType) _
            }
            ' Fills each property with an empty argument of the matching type, so no property is
            ' left without a value.
            dap.Value = Activator.CreateInstance(dap.Type)
            dynamicActivity.Properties.Add(dap)
        Next

        'Copies the parent's namespace settings. This is valuable if the dynamic
        'activity uses VB expressions.
        Microsoft.VisualBasic.Activities.VisualBasic.SetSettings(dynamicActivity, Microsoft.VisualBasic.Activities.VisualBasic.GetSettings(Me))

        'The body of the activity we're creating is whatever ActivityAction we get as input.
        dynamicActivity.Implementation = Function() Body.Handler

        'Return the dynamic activity.
        Return dynamicActivity
    End Function

    ''' <summary>
    ''' The standard designers are registered first, then AsyncTaskActivityDesigner is attached to
    ''' this type.
    ''' </summary>
    Public Sub Register() Implements System.Activities.Presentation.Metadata.IRegisterMetadata.Register
        'Register our ActivityDesigner.
        Dim dm = New DesignerMetadata()
        dm.Register()

        Dim builder = New AttributeTableBuilder()

        'add a custom attribute to the AsyncTaskActivity 
        'so the AsyncTaskActivityDesigner will be used in the designer
        builder.AddCustomAttributes(GetType(AsyncTaskActivity), New DesignerAttribute(GetType(AsyncTaskActivityDesigner)))

        MetadataStore.AddAttributeTable(builder.CreateTable())
    End Sub

    ''' <summary>
    ''' A missing, empty or whitespace-only resource falls back to defaultStrings.
    ''' </summary>
    Private Shared Function GetResourceStrings(resourceName As String, defaultStrings As String)
        'Resourceファイルがない場合はdefaultStringsで設定
        Dim s As String = Application.Current.TryFindResource(resourceName)

        If s Is Nothing OrElse s.Trim = "" Then
            s = defaultStrings
        End If

        Return s
    End Function


End Class
