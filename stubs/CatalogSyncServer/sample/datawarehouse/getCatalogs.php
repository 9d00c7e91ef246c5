{
 "data": [
  {
   "CAT_ID": 1001,
   "ENT_ID": 101,
   "CAT_NAME": "Base Cabinets",
   "ORIGIN_CAT_ID": 1001,
   "VER": "1.0",
   "CAT_CODE": "BASE",
   "ENT_CODE": "ACME",
   "ENT_NAME": "Acme Kitchens",
   "START_DATE": "2024-01-01",
   "END_DATE": "",
   "DISABLE": 0
  },
  {
   "CAT_ID": 1002,
   "ENT_ID": 101,
   "CAT_NAME": "Wall Cabinets",
   "ORIGIN_CAT_ID": 1002,
   "VER": "1.0",
   "CAT_CODE": "WALL",
   "ENT_CODE": "ACME",
   "ENT_NAME": "Acme Kitchens",
   "START_DATE": "2024-01-01",
   "END_DATE": "",
   "DISABLE": 0
  },
  {
   "CAT_ID": 1003,
   "ENT_ID": 101,
   "CAT_NAME": "Pantry Preview",
   "ORIGIN_CAT_ID": 1003,
   "VER": "1.0",
   "CAT_CODE": "PANTRY",
   "ENT_CODE": "ACME",
   "ENT_NAME": "Acme Kitchens",
   "START_DATE": "2024-01-01",
   "END_DATE": "",
   "DISABLE": 2
  },
  {
   "CAT_ID": 2001,
   "ENT_ID": 102,
   "CAT_NAME": "Vanities",
   "ORIGIN_CAT_ID": 2001,
   "VER": "1.0",
   "CAT_CODE": "VAN",
   "ENT_CODE": "BIRCH",
   "ENT_NAME": "Birch Baths",
   "START_DATE": "2024-01-01",
   "END_DATE": "",
   "DISABLE": 0
  }
 ]
}