-- Captions table of the POSInventoryLangModule stand-in (stubs/POSInventoryLangModule.vb).
CREATE TABLE IF NOT EXISTS InventoryLanguageText (
  ModuleID INT NOT NULL,
  ScreenID INT NOT NULL,
  LangID INT NOT NULL,
  TextID INT NOT NULL,
  TextValue VARCHAR(255) NULL,
  PRIMARY KEY (ModuleID, ScreenID, LangID, TextID)
);
