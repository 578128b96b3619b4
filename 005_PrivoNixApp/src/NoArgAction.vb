''' <summary>Een handeling zonder argumenten en zonder uitkomst.</summary>
Public Delegate Sub NoArgAction()
