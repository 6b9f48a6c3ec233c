Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' What a tile asks of the program that hosts it (the program's Application implements it and
    ''' hands itself to each tile). Partial: each part of the program declares the calls its tiles make.
    ''' </summary>
    Partial Public Interface IAppCallback
    End Interface
End Namespace
