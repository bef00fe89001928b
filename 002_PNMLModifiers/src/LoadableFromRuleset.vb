Namespace PNMLModifiers
  Public Interface LoadableFromRuleset
    ''' <summary>
    ''' Implementers configure themselves from the ruleset named by rulesetName.
    ''' </summary>
    Sub LoadFromRuleset(ByVal rulesetName As String)
  End Interface
End Namespace
