{
 "data": [
  {
   "ID": 101,
   "ENT_CODE": "ACME",
   "ENT_NAME": "Acme Kitchens",
   "URL": "https://acme.example",
   "HasImages": 1,
   "HasFiles": 1,
   "HasLayers": 0,
   "HasSymbols": 1,
   "HasSwatches": 0,
   "HasMaterials": 0,
   "DISABLE": 0,
   "created_by": 1,
   "created": "2024-01-01",
   "modified": "2024-06-01",
   "DATA_VERSION": "2024.1"
  },
  {
   "ID": 102,
   "ENT_CODE": "BIRCH",
   "ENT_NAME": "Birch Baths",
   "URL": "https://birch.example",
   "HasImages": 1,
   "HasFiles": 1,
   "HasLayers": 0,
   "HasSymbols": 1,
   "HasSwatches": 0,
   "HasMaterials": 0,
   "DISABLE": 1,
   "created_by": 1,
   "created": "2024-01-01",
   "modified": "2024-06-01",
   "DATA_VERSION": ""
  }
 ]
}