''' <summary>What a rule method does in one case of a file's comparison: copy, move or delete it,
''' or stamp its attributes, case or dates, each towards the source or the destination; Log
''' records the case instead.</summary>
Friend Structure RuleActions
    Dim CopyTo As RuleDefinition.DoToTypes
    Dim MoveTo As RuleDefinition.DoToTypes
    Dim DelFrom As RuleDefinition.DoToTypes
    Dim StampAttr As RuleDefinition.DoToTypes
    Dim StampCase As RuleDefinition.DoToTypes
    Dim StampDate As RuleDefinition.DoToTypes
    Dim Log As Boolean
End Structure
