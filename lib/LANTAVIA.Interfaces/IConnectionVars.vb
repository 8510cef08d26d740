''' <summary>
''' What the data classes take as one argument: the database connection, the central handler, the
''' multilingual processor and the parameters. Implemented by DBStructure.clsConnectionVars.
''' </summary>
Public Interface IConnectionVars
    Inherits IDisposable

    Property dbcConnector As IDatabaseInterface
    Property chlHandler As CentralHandlerLibrary.IHandler
    Property mlpProcessor As Multilingual.IProcessor
    Property prmParameters As ManageParameters.IManageParameters

End Interface
