' Stand-in for the InSim/OutGauge client library: the exceptions that Form1 catches.
' Only UnableToConnectToInSimException is thrown here, when the game refuses the connection.
Public Class InvalidConfigurationException
    Inherits Exception
End Class

Public Class UnableToConnectToInSimException
    Inherits Exception
End Class

Public Class AdminPasswordDoesNotMatchException
    Inherits Exception
End Class

Public Class UDPListenPortAlreadyInUseException
    Inherits Exception
End Class

Public Class AutoReconnectFailedException
    Inherits Exception
End Class
