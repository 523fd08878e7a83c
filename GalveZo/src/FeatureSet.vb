''' <summary>The trace level of a routine by the feature it serves.</summary>
Public Enum FeatureSet
    Data = 1
End Enum
