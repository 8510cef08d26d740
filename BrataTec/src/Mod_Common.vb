' Holds project-wide shared objects so all code in the assembly uses one handler, connector,
' language, processor and connection set.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports Multilingual

Module Mod_Common

    Friend gchlHandler As IHandler 'Global handler entry point
    Friend gdbcConnector As IDatabaseInterface
    ''' <summary>
    ''' Only this and the encryption field are created here; the interface-typed fields stay Nothing
    ''' until assigned.
    ''' </summary>
    Friend gcmlCommonFunction As New CommonFunctions
    Friend gcmlEncryption As New Encryption("CommonLibrary.Encryption")
    Friend glngLanguage As ILanguage
    Friend gmlpProcessor As IProcessor
    Friend gtypConnection As IConnectionVars

End Module
