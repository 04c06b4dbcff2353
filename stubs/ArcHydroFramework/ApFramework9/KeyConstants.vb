' Stand-in for the ApFramework9 library's enumerations (outside library of the same family).
' ApKeyConstants are the ids of the library's resource strings.
Namespace ApFramework9

    Public Enum ApKeyConstants
        ' 101 "Title": the title of a layer-lookup dialog
        TITLE = 101
        ' 102 "HelpTopic"
        HELPTOPIC = 102
        ' 103 "MapName"
        MAPNAME = 103
        ' 104 "DefaultLocation"
        DEFAULTLOCATION = 104
        ' 105 "Verfy": the layer-lookup mode
        VERIFY = 105
        VECTORLOCATION = 106
        RASTERLOCATION = 107
        TIMESERIESLOCATION = 108
        ' 109 "ROOT": the root element of the configuration
        ROOTNODE = 109
        TEMPLATEVIEW = 110
        PROGPARAMS = 111
        MAPVIEWS = 112
        ' 113 "Layers"
        LAYERSNODE = 113
        LAYERNODE = 114
        FIELDS = 115
        FIELDNODE = 116
        TARGETLOCATION = 117
        TARGETDATASETS = 118
        TagName = 119
        ' 120 "Name": the name attribute of a node
        NAME = 120
        [ALIAS] = 121
        DESC = 122
        ' 123 "LayerType"
        LAYERTYPE = 123
        FEATURETYPE = 124
        SHAPETYPE = 125
        CanCreate = 126
        [TYPE] = 127
        FIELDWIDTH = 128
        DECIMALS = 129
        ALLOWNULL = 130
        NULL = 131
        ' 132 "ApConfig": the configuration node name
        CONFIGNODENAME = 132
        ' 133 "Default"
        DEFAULTNODE = 133
        ' 134 "ApFunctions": the node of the functions' settings
        APFUNCTIONS = 134
        ' 135 "ApFunction"
        APFUNCTION = 135
        ' 136 "HelpFileName"
        HELPFILENAME = 136
        SCHEMADATABASELOCATION = 137
        DllPath = 138
        DOMAINNAME = 139
        SUBTYPENAME = 140
        HASZ = 141
        HASM = 142
        VALUE = 145
        USERFORM = 146
        USERFORMPARAMS = 147
        ADDITONALPARAMS = 150
        REQUIRED = 151
        FORINPUT = 152
        ' 153 "ConfigurationIncomplete": the location answered when none is configured
        apConfigInComplete = 153
    End Enum

    Public Enum ApLayerType
        apLtGeneric = 0
        ' a feature class
        apVector = 1
        ' a raster
        RasterLayer = 2
    End Enum

    Public Enum ApLayerCreation
        ' the layer must exist in the map
        ApLayerCreationFromExisting = 0
        ' the layer is made new (and added to the map)
        ApLayerCreationCreateNewLayer = 1
        ' a grid the command writes
        ApLayerCreationGridChange = 2
        ' the layer must exist and be editable
        apLayerMustBeEditable = 3
    End Enum

    Public Enum ApHas
        hasNo = 0
        hasYes = 1
        ' the layer may have it or not
        apHasOptional = 2
    End Enum

    ''' <summary>Whether a requested field must exist in its table: 1 required, 2 added when
    ''' missing, 3 may be absent.</summary>
    Public Enum ApFieldMustExist
        apNo = 0
        ' the field must exist
        apFMERequired = 1
        ' the field is added when missing
        ApFMEmustBeAdded = 2
        ' the field may be absent
        apFMEOptional = 3
    End Enum

    ''' <summary>Application constants of the library (GetAppConst).</summary>
    Public Enum ApProgConstants
        ' the template database of the unique-ID tables
        ApPCUnqIdTblPath = 1
        ' the geodatabase the unique-ID tables are copied from
        ApPCUnqIdWkGdbPath = 2
    End Enum

End Namespace
