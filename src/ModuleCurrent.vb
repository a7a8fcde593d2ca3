' Shared globals: windream session and connect objects, session creation time, attachment count.
Imports WINDREAMLib

Module ModuleCurrent
	Public CURRENToWMSession As Object
	Public CURRENToWMConnect As Object
	Public CURRENToWMSession_Created As DateTime = Now()
	Public CURRENT_ATTMT_COUNT As Integer
End Module
