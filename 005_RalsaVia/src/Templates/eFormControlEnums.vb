Namespace Templates

''' -----------------------------------------------------------------------------
''' <summary>
''' Defines if a question should just be checked for correctness or if it should also be included in the results
''' </summary>
''' -----------------------------------------------------------------------------
Public Enum eFormTemplateControlResultsInclusion
    None = 0
    IncludeInResults = 1
    DisplayOnAssessmentSummary = 2
End Enum

''' <summary>
''' Check is 0, so a field left unset is checked.
''' </summary>
Public Enum eFormTemplateControlScoringInclusion
    Check = 0
    Ignore = 1
End Enum

''' <summary>
''' None is 0, the value of any field left unset.
''' </summary>
Public Enum eFormTemplateControlEventBehviour
    None = 0
    Submit = 1
    Validate = 2
    Change = 3
    Show = 4

End Enum


End Namespace
