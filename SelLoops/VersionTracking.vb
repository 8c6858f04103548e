''' <summary>
''' History entries below run newest first.
''' </summary>
Module VersionTracking
    ''' <summary>
    ''' Public field rather than a constant, so any code can overwrite it at run time.
    ''' </summary>
    Public RevisionString As String = "SelLoops Release 6.0.0.0, January 10, 2022"

    '6.1.0.8
    'Added File Version
    '05/16/2024
    'Removed wcfUaGateway

    '6.0.0.0
    'Modified Client Proof Testing Code
    'Added T1 AND T2 Width to DB
    '01/10/2022
    '********************************
    '5.0.c
    'Modified Files:
    'SelLoops.UASetup
    'SelLoops.ServiceStatus
    '01/17/2019
    '*******************************
    '5.0.b
    'Modified Files:
    'MDIFORM1.FRM
    'VB.NET   SelLoops  AppMain.vb
    'VB.NET   SelLoops  ServiceStatus.vb
    'VB.NET   SelLoops  UasClSelLoop.vb
    'VB.NET   SelLoops  PerfTest.vb
    'Modified Project:  SelLoops V 5.0
    '11/29/2018
    '********************************************
End Module
