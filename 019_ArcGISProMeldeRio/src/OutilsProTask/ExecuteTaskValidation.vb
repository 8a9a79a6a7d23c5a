' Each object pairs one validation check with the BaseTask.TaskValidation value that identifies
' it, so a task's Validate loop can skip the check when that value is listed in
' IgnoredValidations.
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.OutilsProTask
Namespace OutilsProTask
Public Class ExecuteTaskValidation

    Public action As Action
    Public validationCondition As BaseTask.TaskValidation

    Public Sub New(_action As Action, _validationCondition As BaseTask.TaskValidation)
        action = _action
        validationCondition = _validationCondition
    End Sub
End Class

Public Class ExecuteTaskAsyncValidation

    ''' <summary>
    ''' The delegate returns a Task, so whoever invokes it must await that Task to see any failure.
    ''' </summary>
    Public action As Func(Of Task)
    Public validationCondition As BaseTask.TaskValidation

    Public Sub New(_action As Func(Of Task), _validationCondition As BaseTask.TaskValidation)
        action = _action
        validationCondition = _validationCondition
    End Sub
End Class
End Namespace
