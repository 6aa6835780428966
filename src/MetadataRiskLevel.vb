''' <summary>
''' Ordered from harmless to critical: the views treat a level above Technical as relevant and
''' sort by it descending.
''' </summary>
Public Enum MetadataRiskLevel
    Technical = 0
    Notice = 1
    PrivateData = 2
    Sensitive = 3
End Enum
