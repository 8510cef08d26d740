' Gives the whole assembly one shared Handler and one CommonFunctions instance.
Imports CentralHandlerLibrary

Friend Module Mod_Global

	Friend gchlHandler As New Handler("Server Configuration", False, 15000, True, "Log.dat", Application.ProductVersion)
	Friend gcmlFunction As New CommonLibrary.CommonFunctions

End Module
