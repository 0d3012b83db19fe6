''' <summary>
''' Signature for callbacks that take one GatekeeperMessage response and return nothing.
''' </summary>
Friend Delegate Sub ProcessResponseEventCallbackDelegate(ByVal response As GatekeeperMessage)
