namespace CrystalImportBridge_4_8
{
}
