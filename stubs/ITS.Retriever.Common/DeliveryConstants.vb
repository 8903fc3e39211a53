' Stand-in for the outside assembly ITS.Retriever.Common (not in the repo, not served):
' only the DeliveryConstants members VELTADOR.Storage's ResultTransformObject uses.
' The real values are unknown. Object types follow the OT numbers the engine writes
' (a discrete item is 4, a scenario 13); flags take the like-named bits of
' VELTADOR's DeliveryOptions where one exists, else a distinct bit chosen here.

''' <summary>
''' Object types and test option/override flags used when a result is transformed.
''' </summary>
Public NotInheritable Class DeliveryConstants

    Public Enum ObjectTypes As Integer
        OBJ_ITEM_DISCRETE = 4
        OBJ_SCENARIO_TOP_LEVEL = 13
        OBJ_ITEM_SET_TOP_LEVEL = 30
        OBJ_ESSAY = 19
        OBJ_RESPONSIVE_MATH = 20
        OBJ_NUMBER_GROUPING = 21
        OBJ_RATIONALE_GROUPING = 22
    End Enum

    Public Enum TestOptionFlags As Integer
        TDELIVER_OPTION_SHOW_ALL_ITEMS = 256
        TDELIVER_OPTION_SHOW_IF_PROCTOR = 262144
        TDELIVER_OPTION_BA_SELF_PACED = 1048576
    End Enum

    Public Enum TestOverridesFlags As Integer
        TDELIVER_OVERRIDE_INCLUDE_ESSAY_ITEMS = 128
        TDELIVER_OVERRIDE_INCLUDE_EE = 1073741824
        TDELIVER_OVERRIDE_AUDIO_CHECK = 536870912
    End Enum

End Class
