' Json.NET mapping classes for Gen2 scene and scene-collection payloads. Each property binds to
' the JSON key named in its JsonProperty attribute. The two wrapper classes nest either a scene
' list or a scene-collection list under a top-level Scenes key.
Imports Scheduler
Imports Newtonsoft.Json

''' <summary>
''' Scene list in Gen2 form. SceneData holds the scene records, and SceneIds is bound to the
''' JSON key sceneIds.
''' </summary>
Class PowerViewSceneGen2
	<JsonProperty("sceneData")>
	Public Property SceneData As PowerViewSceneDataGen2()
	<JsonProperty("sceneIds")>
	Public Property SceneIds As Integer()
End Class

''' <summary>
''' One element of SceneData. Json.NET fills each property from its key and leaves an integer at 0
''' when its key is absent from the payload.
''' </summary>
Class PowerViewSceneDataGen2
	<JsonProperty("colorId")>
	Public Property ColorId As Integer
	<JsonProperty("iconId")>
	Public Property IconId As Integer
	<JsonProperty("id")>
	Public Property Id As Integer
	<JsonProperty("name")>
	Public Property Name As String
	<JsonProperty("networkNumber")>
	Public Property NetworkNumber As Integer
	<JsonProperty("order")>
	Public Property Order As Integer
	<JsonProperty("roomId")>
	Public Property RoomId As Integer
End Class


''' <summary>
''' Both wrappers read the same key, Scenes, but with different content types, so the class picked
''' for deserializing decides whether that object is read as scenes or as scene collections.
''' </summary>
Class PowerViewScenesGen2
	<JsonProperty("Scenes")>
	Public Property Scenes As PowerViewSceneGen2
End Class

Class PowerViewSceneCollectionsGen2
	<JsonProperty("Scenes")>
	Public Property Scenes As PowerViewSceneCollectionGen2
End Class

Class PowerViewSceneCollectionGen2
	<JsonProperty("sceneCollectionData")>
	Public Property SceneCollectionData As PowerViewSceneCollectionDataGen2()
	<JsonProperty("sceneCollectionIds")>
	Public Property SceneCollectionIds As Integer()
End Class

Class PowerViewSceneCollectionDataGen2
	<JsonProperty("colorId")>
	Public Property ColorId As Integer
	<JsonProperty("iconId")>
	Public Property IconId As Integer
	<JsonProperty("id")>
	Public Property Id As Integer
	<JsonProperty("name")>
	Public Property Name As String
	<JsonProperty("order")>
	Public Property Order As Integer
End Class
