Namespace Enums
    ''' <summary>
    ''' Values are implicit and count up from 0 in declaration order, so inserting or reordering
    ''' members renumbers every later one, and anything stored as a number would then read as a
    ''' different reason.
    ''' </summary>
    Public Enum ExcludeFromCodeCoverageReasons
        AutoProperties
        Constructor
        ConstructorOnly
        ConstructorsAreTestedWithDifferentParameters
        DoesNotGetLogic
        ExcessiveCoverage
        Initialization
        InitializationCode
        MissingEverything
        MissingTest
        NoData
        NonSecurityRelated
        OncePassed
        PassThrough
        PassThroughCall
        PassesThrough
        PrivateMethodNoLongerCalled
        Service
        ServiceContainTheseCalls
        ServiceLayerMethods_BusinessLayerHandlesTests
        TrivialWrapper
        UnderDevelopment
        WrapsProcessor
        WrapsProcessorInitialization
    End Enum
End Namespace
