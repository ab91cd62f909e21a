Option Strict On
Option Explicit On


Namespace LURITSWCFServiceTest
    
End Namespace
