Imports System.IO
Imports GTA
Imports GTA.Native
Imports GTA.Math
#Disable Warning BC42105, BC42106, BC42107, BC42309, BC42105, BC42106, BC42107, BC42353, BC42355, BC42356, BC42376

''' <summary>
''' Advanced Suit Changer Class
''' </summary>
''' <remarks></remarks>
Partial Public Class SuitLibrary
    ''' <summary>
    ''' Defines a Suit Data
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class Suit

        ''' <summary>
        ''' Suit Entity Base
        ''' </summary>
        ''' <remarks></remarks>
        Dim modelBase As Model
        ''' <summary>
        ''' Suit Model Name
        ''' </summary>
        ''' <remarks></remarks>
        Public _modelName As String

        ''' <summary>
        ''' Suit ID
        ''' </summary>
        ''' <remarks></remarks>
        Public _suitId As Integer

        ''' <summary>
        ''' Suit Description
        ''' </summary>
        ''' <remarks></remarks>
        Public Description As String

        ''' <summary>
        ''' Defines whether or not the Suit is active
        ''' </summary>
        ''' <remarks></remarks>
        Public IsActive As Boolean

        ''' <summary>
        ''' Component Variations Set for the Suit
        ''' </summary>
        ''' <remarks></remarks>
        Public ComponentVariations As List(Of TComponentVariation)

        ''' <summary>
        ''' User Ped
        ''' </summary>
        ''' <remarks></remarks>
        Public ped As Ped
        ''' <summary>
        ''' Suit Flag to use an Alternate Rig
        ''' </summary>
        ''' <remarks></remarks>
        Public UseAlternateRig As Boolean
        ''' <summary>
        ''' Key that toggles the Suit
        ''' </summary>
        ''' <remarks></remarks>
        Public ToggleKey As Windows.Forms.Keys
        ''' <summary>
        ''' Suit Flag to reset Ped Components before applying the Suit
        ''' </summary>
        ''' <remarks></remarks>
        Public ClearPropsFirst As Boolean
        ''' <summary>
        ''' Reference to Parent Suit Library object
        ''' </summary>
        ''' <remarks></remarks>
        Public Owner As SuitLibrary
        ''' <summary>
        ''' Suit Movement Clip Set
        ''' </summary>
        ''' <remarks></remarks>
        Public ClipsetName As String
        ''' <summary>
        ''' Reference to Suit Config File Handler
        ''' </summary>
        ''' <remarks></remarks>
        Public SourceFile As IniFile
        ''' <summary>
        '''  Reference to Suit Additional Parts List
        ''' </summary>
        ''' <remarks></remarks>
        Public Parts As List(Of TSuitPart)

        ''' <summary>
        ''' Defines if Player must be Hidden to wear this Suit
        ''' </summary>
        ''' <remarks></remarks>
        Public HidePedOnApply As Boolean

        ''' <summary>
        ''' Suit numeric sequence ID
        ''' </summary>
        ''' <remarks></remarks>
        Public Index As Integer

        ''' <summary>
        ''' Suit Config File Path
        ''' </summary>
        ''' <remarks></remarks>
        Public FilePath As String
        ''' <summary>
        ''' Suit Structure to hold Additional Part Configurations
        ''' </summary>
        ''' <remarks></remarks>
        Public Class TSuitPart

            'adds additional suit configurations
            Public sName As String
            Public sModel As String
            Public mModel As Model
            Public objPart As Prop
            Public posOffset As Vector3
            Public rotOffset As Vector3
            Public destBoneId As Integer
            Public user As Ped
            Public bHideInFirstPerson As Boolean


            Public Sub attach(ByVal pUser As Ped)
                user = pUser

                ' The bone id is resolved to the ped's bone index before attaching.
                THelper.attachEntToEnt(Me.objPart, Me.user, 0, THelper.getPedBoneIndex(Me.user, Me.destBoneId), Me.posOffset, Me.rotOffset, False, False, False, False, True)
                ' Motion blur is turned off once attached, and ShowParts turns it off again when
                ' it shows the part.
                Native.Function.Call(Hash.SET_ENTITY_MOTION_BLUR, objPart, False)
            End Sub

        End Class

        ''' <summary>
        ''' Variation Structure to hold Component Variation Configurations
        ''' </summary>
        ''' <remarks></remarks>
        Partial Public Class TComponentVariation

            ''' <summary>
            ''' Component ID
            ''' </summary>
            ''' <remarks></remarks>
            Public component As Integer
            ''' <summary>
            ''' Component Variation Drawable ID
            ''' </summary>
            ''' <remarks></remarks>
            Public variation As Integer
            ''' <summary>
            ''' Component Variation Texture ID
            ''' </summary>
            ''' <remarks></remarks>
            Public textureIndex As Integer
        End Class

        ''' <summary>
        ''' Enumeration of Configuration File Types
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum TConfigType
            ''' <summary>
            ''' INI File Integer Type
            ''' </summary>
            ''' <remarks></remarks>
            tpInteger = 1
            ''' <summary>
            ''' INI File Float Type
            ''' </summary>
            ''' <remarks></remarks>
            tpFloat = 2
            ''' <summary>
            ''' INI File String Type
            ''' </summary>
            ''' <remarks></remarks>
            tpString = 3
            ''' <summary>
            ''' INI File Key Type
            ''' </summary>
            ''' <remarks></remarks>
            tpKey = 4
        End Enum

        ''' <summary>
        ''' Sets the Player Ped Animation Clipset to override when wearing a Suit
        ''' </summary>
        ''' <param name="user">Input Ped</param>
        ''' <remarks></remarks>
        Public Sub ApplyMovementClipset(ByVal user As Ped)
            If Me.ClipsetName <> "" Then
                ' An empty ClipsetName leaves the movement clipset untouched. Only one frame
                ' passes between the request and the use.
                THelper.requestPedMovementClipset(Me.ClipsetName)
                Script.Wait(0)
                THelper.setPedMovementClipset(user, Me.ClipsetName, 1.0)
            End If
        End Sub

        ''' <summary>
        ''' Requests and Returns the Suit Model
        ''' Player Model is returned when Suit has no Model defined
        ''' </summary>
        ''' <param name="iWaitAmount">Amount of Time to Wait for the Model Cache</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function LoadModel(Optional ByVal iWaitAmount As Short = 0) As Model
            ' An empty name or the fixed name means the suit uses the player's current model. Only
            ' iWaitAmount passes after Request, and with the default of 0 that is a single frame,
            ' so callers should poll IsModelReady.
            If Me._modelName = "" OrElse Me._modelName.ToLower = AnimNames.ᣉᙆ Then Me.modelBase = Game.Player.Character.Model
            Me.modelBase.Request()
            Script.Wait(iWaitAmount)
            Return Me.modelBase
        End Function

        ''' <summary>
        ''' Loads all cached Component Variations
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ApplyComponents()
            ' With no variations, ClearPedProps is skipped as well, so ClearPropsFirst has no
            ' effect on a suit that has no variations.
            If Me.ComponentVariations.Count > 0 Then
                'reset variation
                ClearPedProps()

                'let some time to take effect
                Script.Wait(100)

                For Each var As TComponentVariation In Me.ComponentVariations

                    'use component variation
                    If Native.Function.Call(Of Boolean)(Hash.IS_PED_COMPONENT_VARIATION_VALID, Me.ped, var.component, var.variation, var.textureIndex) Then
                        Native.Function.Call(Hash.SET_PED_COMPONENT_VARIATION, Me.ped, var.component, var.variation, var.textureIndex, 0)
                    Else
                        THelper.logMsg(AnimNames.ᣋᙆ & Me.ComponentVariations.IndexOf(var) + 1 & AnimNames.ᣍᙆ & var.component & AnimNames.ᣏᙆ & var.variation & AnimNames.ᣑᙆ & var.textureIndex, True, True, False, "", 0)
                    End If

                Next
            End If
        End Sub

        ''' <summary>
        ''' Resets Ped Component Variations to default
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ClearPedProps()
            ' Together with the wait in ApplyComponents, a reset suit waits about 200 ms before
            ' its variations are applied.
            If Me.ClearPropsFirst Then
                Script.Wait(100) 'wait a bit...
                Native.Function.Call(Hash.SET_PED_DEFAULT_COMPONENT_VARIATION, Me.ped)

            End If
        End Sub

        ''' <summary>
        ''' Defines if there's any Additional Parts in the Suit
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function HasParts() As Boolean
            Return Me.Parts.Count > 0
        End Function

        ''' <summary>
        ''' Adds a Part Object to the Suit Data
        ''' </summary>
        ''' <param name="pModel">Input Model Name</param>
        ''' <param name="idBone">Attachment Bone ID</param>
        ''' <param name="pOffset">Attachment Position Offset</param>
        ''' <param name="rOffset">Attachment Rotation Offset</param>
        ''' <remarks></remarks>
        Public Sub AddPart(ByVal pModel As String, ByVal idBone As Integer, ByVal pOffset As Vector3, ByVal rOffset As Vector3)
            ' objPart stays Nothing here and sName stays empty. The prop must exist before attach,
            ' and ShowParts and RemoveSuit skip parts that fail THelper.Exists.
            Dim tpart As New TSuitPart
            tpart.sModel = pModel
            tpart.destBoneId = idBone
            tpart.posOffset = pOffset
            tpart.rotOffset = rOffset

            Me.Parts.Add(tpart)
        End Sub

        ''' <summary>
        ''' Fades Out the Screen
        ''' Restores the Player Model when the Suit has its own Model
        ''' Removes the Suit Additional Parts
        ''' Makes user Visible and Resets its Alpha
        ''' Fades In the Screen
        ''' </summary>
        ''' <param name="bFadeScreenToBlack">UI - Fades Screen Out</param>
        ''' <param name="bFadeScreenFromBlack">UI - Fades Screen In</param>
        ''' <remarks></remarks>
        Public Sub RemoveSuit(Optional ByVal bFadeScreenToBlack As Boolean = False, Optional ByVal bFadeScreenFromBlack As Boolean = False)

            'fade out user
            If bFadeScreenToBlack Then
                Game.FadeScreenOut(100)
                Script.Wait(200)
            End If

            'set base ped components
            If Me.ped.Handle = Game.Player.Character.Handle Then 'person is player ------
                If Me.HasModelName Then 'has a valid model
                    ' The player model is restored from the shared SuitLibrary.playerModel, not from
                    ' this suit's own modelBase field, so every suit restores to the same stored
                    ' model. This only runs when the ped is the player and the suit has a model
                    ' name of its own.
                    Native.Function.Call(Hash.SET_PLAYER_MODEL, Game.Player, SuitLibrary.playerModel.Hash)
                    ' The half-second wait lets the model swap settle before clothes and weapons
                    ' are restored for the hash of the model the player now has.
                    Script.Wait(500)
                    'refresh clothes and weapons
                    THelper.restoreUserClothes(Game.Player.Character, Game.Player.Character.Model.Hash)
                    THelper.restorePedWeapons(Game.Player.Character, Game.Player.Character.Model.Hash)
                End If
            End If

            'Remove props...
            Try
                For Each p As TSuitPart In Me.Parts
                    ' The handler around each part lets one failing part leave the others to be
                    ' removed. The outer handler shows the error for 10 seconds.
                    Try
                        If THelper.Exists(p.objPart) Then
                            'detach from ped
                            p.objPart.Detach()
                            'hide object
                            p.objPart.IsVisible = False
                            'remove object
                            p.objPart.Delete()
                        End If
                    Catch
                    End Try
                Next
            Catch ex As Exception
                GTA.UI.ShowSubtitle(AnimNames.ᣳᙆ & ex.Message, 10000)
            End Try

            ' Visibility and alpha are always restored, whatever HidePedOnApply is, undoing what
            ' ShowParts does.
            Me.ped.IsVisible = True
            Me.ped.ResetAlpha()

            'fade in user
            If bFadeScreenFromBlack Then
                Script.Wait(200)
                Game.FadeScreenIn(100)
                Script.Wait(200)
            End If
        End Sub

        ''' <summary>
        ''' Returns the Suit Model Hash (when available)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetModelHash() As Integer
            ' With no model name this returns the 1-based suit id, not a hash, so the result is a
            ' model hash only when HasModelName is true.
            If Me._modelName = "" Then
                Return Me._suitId
            Else
                Return Me.modelBase.Hash
            End If
        End Function

        ''' <summary>
        ''' Returns whether or not Suit Model is Loaded
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function IsModelReady() As Boolean
            ' This is true when there is no model name, since the player model is used, and
            ' otherwise only once modelBase is loaded.
            Return Not ((Me._modelName <> "") AndAlso Not Me.modelBase.IsLoaded)
        End Function

        ''' <summary>
        ''' Defines whether or not Suit Model is defined
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function HasModelName() As Boolean
            Return Me._modelName <> ""
        End Function

        ''' <summary>
        ''' Shows Additional Parts
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ShowParts()

            ' hide suit base
            If Me.HidePedOnApply Then

                ' set base visible state
                Me.ped.IsVisible = False
                ' Both visibility and alpha are set, and RemoveSuit resets both.
                Me.ped.Alpha = 0

            End If

            'show prop parts
            For Each p As TSuitPart In Me.Parts
                Try
                    If THelper.Exists(p.objPart) Then
                        'show object
                        p.objPart.IsVisible = True
                        Native.Function.Call(Hash.SET_ENTITY_MOTION_BLUR, p.objPart, False)
                    End If
                Catch
                End Try

            Next
        End Sub

        ''' <summary>
        ''' Returns a Configuration from File for a Certain Option
        ''' </summary>
        ''' <param name="cfgName">Configuration Name</param>
        ''' <param name="cfgCategory">Configuration Category</param>
        ''' <param name="sDefault">Default Selected Option</param>
        ''' <param name="cfgType">Configuration Type</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ReadConfig(ByVal cfgName As String, ByVal cfgCategory As String, ByVal sDefault As String, ByVal cfgType As TConfigType) As String
            ' FilePath must be set. A new IniFile is opened on every call, and the typed result is
            ' returned as a String, so an integer read comes back as text such as "5".
            If Me.FilePath = "" Then Throw New Exception(AnimNames.ᣛᙆ) ' ini file must be assigned

            Dim ini As New IniFile(Me.FilePath, "")

            Select Case cfgType
                Case TConfigType.tpInteger
                    Return ini.ReadInt(cfgName, cfgCategory, sDefault, True)
                Case TConfigType.tpFloat
                    Return ini.ReadDouble(cfgName, cfgCategory, sDefault, True)
                Case TConfigType.tpKey
                    Return ini.ReadKeys(cfgName, cfgCategory, sDefault, True)
                Case Else
                    Return ini.ReadString(cfgName, cfgCategory, sDefault, True)
            End Select
        End Function

        ''' <summary>
        ''' Write Config File
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SaveConfig()

            'Generates Valid Writing Config for Script
            If Me.FilePath = "" Then Throw New Exception(AnimNames.ᣝᙆ) ' ini file must be assigned

            'Config
            Dim ini As New IniFile(Me.FilePath, "")
            ini.WriteValue(AnimNames.ᣟᙆ, AnimNames.ᣡᙆ, Me._modelName)
            ini.WriteValue(AnimNames.ᣣᙆ, AnimNames.ᣥᙆ, Me.Description)
            ini.WriteBool(AnimNames.ᣧᙆ, AnimNames.ᣩᙆ, Me.UseAlternateRig)
            ini.WriteBool(AnimNames.ᣫᙆ, AnimNames.ᣭᙆ, Me.ClearPropsFirst)
            ini.WriteValue(AnimNames.ᣯᙆ, AnimNames.ᣱᙆ, Me.ClipsetName)

            'save each part
            For Each part As TSuitPart In Me.Parts
                ' Keys are numbered from the 1-based list position, matching the loop in
                ' LoadFolder that starts at 1, so saved parts load back in the same order.
                ini.WriteValue(AnimNames.ais, AnimNames.ᤃᙆ & Me.Parts.IndexOf(part) + 1, part.sName)
                ini.WriteValue(AnimNames.ᤅᙆ, AnimNames.ᤇᙆ & Me.Parts.IndexOf(part) + 1, part.sModel)
                ini.WriteValue(AnimNames.ᤉᙆ, AnimNames.ᤋᙆ & Me.Parts.IndexOf(part) + 1, part.destBoneId)

                ini.WriteBool(AnimNames.ᤍᙆ, AnimNames.ᤏᙆ & Me.Parts.IndexOf(part) + 1, part.bHideInFirstPerson)

                ini.WriteValue(AnimNames.ᤑᙆ, AnimNames.ᤓᙆ & Me.Parts.IndexOf(part) + 1, part.posOffset.X)
                ini.WriteValue(AnimNames.ᤕᙆ, AnimNames.ᤗᙆ & Me.Parts.IndexOf(part) + 1, part.posOffset.Y)
                ini.WriteValue(AnimNames.aiu, AnimNames.ᤛᙆ & Me.Parts.IndexOf(part) + 1, part.posOffset.Z)

                ini.WriteValue(AnimNames.ᤝᙆ, AnimNames.aiw & Me.Parts.IndexOf(part) + 1, part.rotOffset.X)
                ini.WriteValue(AnimNames.aiy, AnimNames.aja & Me.Parts.IndexOf(part) + 1, part.rotOffset.Y)
                ini.WriteValue(AnimNames.ajc, AnimNames.aje & Me.Parts.IndexOf(part) + 1, part.rotOffset.Z)
            Next

            ini.WriteBool(AnimNames.ajg, AnimNames.aji, Me.HidePedOnApply)
        End Sub

    End Class

    ''' <summary>
    ''' Collection of Available Suits Data
    ''' </summary>
    ''' <remarks></remarks>
    Public Suits As List(Of Suit)

    ''' <summary>
    ''' Suit Entity Base Model Reference
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared playerModel As New Model

    ''' <summary>
    ''' Checks for a Loaded Suit based on its Predefined Input Key
    ''' </summary>
    ''' <param name="pKey">Input Key to Search</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindByKey(ByVal pKey As Windows.Forms.Keys) As Suit
        ' The first loaded suit with the key wins, so a later suit with the same key is never
        ' found. Nothing is returned when no suit matches.
        For Each item As Suit In Me.Suits
            If item.ToggleKey = pKey Then Return item
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Checks for a Loaded Suit based on its Configuration File Name
    ''' </summary>
    ''' <param name="sFileName">Input Config Filename</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindByFileName(ByVal sFileName As String) As Suit
        For Each item As Suit In Me.Suits
            ' FilePath holds the full path, so sFileName must be a full path too. The match
            ' ignores case.
            If item.FilePath.ToLower() = sFileName.ToLower() Then Return item
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Loads all Suit Configuration Files of a Folder and Creates an Instance of Suit for each
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LoadFolder(ByVal sFolder As String, ByVal sFileNamePattern As String, ByVal pScriptDisplayName As String)

        Try

            Dim suitItem As Suit ' class item
            Dim sCfgName As String
            Dim cfgWriter As StreamWriter
            Dim ini As IniFile
            Dim idKey As Short
            Dim sModelName As String
            Dim varItem As Suit.TComponentVariation

            If Not Directory.Exists(sFolder) Then Directory.CreateDirectory(sFolder)

            Dim dirs As DirectoryInfo = New DirectoryInfo(sFolder)

            'search for config files
            'when no config is found, generate defaults
            If dirs.GetFiles(sFileNamePattern).Count = 0 Then

                ' create config file with default values
                sCfgName = sFolder & sFileNamePattern.Replace(AnimNames.ajq, AnimNames.ajs)
                cfgWriter = New StreamWriter(sCfgName)
                cfgWriter.Write(AnimNames.aju)
                cfgWriter.Close()
                cfgWriter.Dispose()

                ini = New IniFile(sCfgName, "")
                ' The return values are discarded. These reads are there to have the default
                ' entries written into the new file.
                ini.ReadString(AnimNames.ajw, AnimNames.ajy, AnimNames.ajz, True)
                ini.ReadString(AnimNames.akb, AnimNames.akd, AnimNames.ᥑᙆ, True)
                ini.ReadString(AnimNames.ᥓᙆ, AnimNames.ᥕᙆ, AnimNames.ᥗᙆ, True)
            End If

            ' GetFiles is called again so that a default file created above is included.
            For Each f As FileInfo In dirs.GetFiles(sFileNamePattern)
                Try
                    ini = New IniFile(f.FullName, "")
                    'getting suit model name
                    sModelName = ini.ReadString(AnimNames.ᥳᙆ, AnimNames.ᥛᙆ, "", True)
                    ' The placeholder model value is treated the same as no model.
                    If sModelName = AnimNames.ᥝᙆ Then sModelName = "" 'removes default

                    'create suit
                    suitItem = New Suit(sModelName, ini.ReadString(AnimNames.ᥟᙆ, AnimNames.ᥡᙆ, AnimNames.ᥣᙆ & Me.Suits.Count + 1, True), Me.Suits.Count + 1)
                    suitItem.SourceFile = ini
                    suitItem.Owner = Me
                    'associates id based on ini each read
                    suitItem._suitId = Me.Suits.Count + 1

                    ' The suit is in Suits from here on, so an exception in any later read leaves
                    ' it in the list with only the settings read so far. A file that fails before
                    ' this line is not added and takes no number.
                    Me.Suits.Add(suitItem)

                    suitItem.FilePath = f.FullName

                    'getting suit settings
                    suitItem.UseAlternateRig = ini.ReadBool(AnimNames.ᥥᙆ, AnimNames.ᥧᙆ, suitItem.UseAlternateRig, True)
                    suitItem.ClearPropsFirst = ini.ReadBool(AnimNames.ᥩᙆ, AnimNames.ᥫᙆ, suitItem.ClearPropsFirst, True)
                    suitItem.ToggleKey = ini.ReadKeys(AnimNames.ᥭᙆ, AnimNames.akg, suitItem.ToggleKey, True)
                    suitItem.ClipsetName = ini.ReadString(AnimNames.ᥱᙆ, AnimNames.ᙵᙇ, suitItem.ClipsetName, True)

                    'now configuring the additional parts
                    idKey = 1
                    'check if there's a part declaration
                    Do While ini.ReadString(AnimNames.ᙯᙇ, AnimNames.ᙱᙇ & idKey, "", True) <> ""

                        With ini
                            suitItem.AddPart(.ReadString(AnimNames.ᙃᙇ, AnimNames.ᙅᙇ & idKey, "", True), .ReadInt(AnimNames.ᙇᙇ, AnimNames.ᙉᙇ & idKey, 0, True), New Vector3(.ReadDouble(AnimNames.ᙋᙇ, AnimNames.ᙍᙇ & idKey, 0, True), .ReadDouble(AnimNames.ᙏᙇ, AnimNames.ᙑᙇ & idKey, 0, True), .ReadDouble(AnimNames.ᙓᙇ, AnimNames.ᙕᙇ & idKey, 0, True)), New Vector3(.ReadDouble(AnimNames.ᙗᙇ, AnimNames.ᙳᙇ & idKey, 0, True), .ReadDouble(AnimNames.ᙛᙇ, AnimNames.ᙝᙇ & idKey, 0, True), .ReadDouble(AnimNames.ᙟᙇ, AnimNames.ᙡᙇ & idKey, 0, True)))

                            ' Parts.Count - 1 is the part AddPart just appended.
                            suitItem.Parts(suitItem.Parts.Count - 1).bHideInFirstPerson = (.ReadString(AnimNames.ᙣᙇ, AnimNames.ᙥᙇ & idKey, AnimNames.ᙧᙇ, True) = AnimNames.ᙩᙇ)

                            suitItem.Parts(suitItem.Parts.Count - 1).sName = .ReadString(AnimNames.ᙫᙇ, AnimNames.aki & idKey, "", True)
                        End With

                        idKey += 1
                    Loop

                    ' When no part 1 exists, these reads are made only to have a template of part
                    ' 1 entries written with empty or zero defaults. Their return values are
                    ' discarded.
                    If idKey = 1 AndAlso ini.ReadString(AnimNames.akj, AnimNames.ᝃᙇ & idKey, "", True) = "" Then
                        ini.ReadString(AnimNames.ᝅᙇ, AnimNames.ᝇᙇ & idKey, "", True)
                        ini.ReadInt(AnimNames.ᝉᙇ, AnimNames.ᝋᙇ & idKey, 0, True)
                        ini.ReadDouble(AnimNames.ᝍᙇ, AnimNames.ᝏᙇ & idKey, 0, True)
                        ini.ReadDouble(AnimNames.ᝑᙇ, AnimNames.ako & idKey, 0, True)
                        ini.ReadDouble(AnimNames.akq, AnimNames.akr & idKey, 0, True)
                        ini.ReadDouble(AnimNames.akt, AnimNames.akv & idKey, 0, True)
                        ini.ReadDouble(AnimNames.akx, AnimNames.aky & idKey, 0, True)
                        ini.ReadDouble(AnimNames.ᝡᙇ, AnimNames.ᝣᙇ & idKey, 0, True)
                        ini.ReadString(AnimNames.ᝥᙇ, AnimNames.ᝧᙇ & idKey, AnimNames.ᝩᙇ, True)
                        ini.ReadString(AnimNames.ᝫᙇ, AnimNames.akz & idKey, "", True)
                    End If

                    'getting suit settings
                    suitItem.HidePedOnApply = (ini.ReadString(AnimNames.ᝯᙇ, AnimNames.alb, AnimNames.alc, True) = AnimNames.ឃᙇ)

                    'now configuring component variation
                    idKey = 1
                    'check if there's a variation declaration
                    Do While ini.ReadString(AnimNames.ទᙇ, AnimNames.នᙇ & idKey, "", True) <> ""

                        'appends for configured component variation
                        With ini
                            ' Missing component, drawable or texture entries read as 0.
                            varItem = New Suit.TComponentVariation(.ReadInt(AnimNames.ចᙇ, AnimNames.ជᙇ & idKey, 0, True), .ReadInt(AnimNames.ញᙇ, AnimNames.ឋᙇ & idKey, 0, True), .ReadInt(AnimNames.ឍᙇ, AnimNames.តᙇ & idKey, 0, True))
                        End With

                        suitItem.ComponentVariations.Add(varItem)

                        idKey += 1
                    Loop

                    ' This writes the same kind of template for variation 1 when no variation is
                    ' declared.
                    If idKey = 1 AndAlso ini.ReadString(AnimNames.ផᙇ, AnimNames.ភᙇ & idKey, "", True) = "" Then
                        ini.ReadInt(AnimNames.ឳᙇ, AnimNames.លᙇ & idKey, 0, True)
                        ini.ReadInt(AnimNames.ឝᙇ, AnimNames.សᙇ & idKey, 0, True)
                        ini.ReadInt(AnimNames.ឡᙇ, AnimNames.ឣᙇ & idKey, 0, True)
                    End If

                Catch ex As Exception
                    'falha ao carregar arquivos de configurações de roupas...
                    GTA.UI.Notify(AnimNames.ឥᙇ & ex.Message)
                    GTA.UI.ShowSubtitle(AnimNames.ឧᙇ & ex.Message)
                End Try
            Next
        Catch ex As Exception
            'falha ao carregar arquivos de configurações de roupas...
            GTA.UI.Notify(AnimNames.ឩᙇ & ex.Message)
            GTA.UI.ShowSubtitle(AnimNames.ឫᙇ & ex.Message)
        End Try
    End Sub
End Class
#Enable Warning BC42105, BC42106, BC42107, BC42309, BC42105, BC42106, BC42107, BC42353, BC42355, BC42356, BC42376
