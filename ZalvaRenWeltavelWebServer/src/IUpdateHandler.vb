' Contract for receiving an object action with the object's ID and the object itself.
Imports ZalvaRen.Weltavel.Common

Public Interface IUpdateHandler
    Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzWeltavelObject As WeltavelObject)
End Interface
