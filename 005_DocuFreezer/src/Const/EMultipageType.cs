/*
 * Three multipage output choices, with explicit values 0, 1 and 2.
 */
namespace Const
{
    public enum EMultipageType
    {
        mpMultipageFileForTheWholeDocument = 0,
        mpCreateSinglePageFileForEachPage = 1,
        mpAppendToExistingDocument = 2,
    };
}
