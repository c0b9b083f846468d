' Declares an asynchronous writer with a start step that takes map settings plus working and
' template folders, a per-page write step and a finish step.
Imports xml.core.Maps
Imports xml.core.Url

Namespace Business.writers
Public Interface iWriter

    Function Start(ByVal map As MapSettings, ByVal workingFolder As String, ByVal templateFolder As String) As Task
    Function Finish() As Task
    Function writeItem(ByVal url As pageUrlResponse) As Task
End Interface
End Namespace
