/*
 * Loads embedded PNG icons into a static dictionary keyed by the integer value of each
 * EFileInterfaceType, so icon bytes can be looked up by file interface type. AssembleIcons
 * rebuilds the whole dictionary and has to run before IconsDict is read. GetResourceFile reads an
 * entire manifest resource from this assembly into a byte array.
 */
using System;
using System.Collections.Generic;

using Fenvalix.Common;
using System.IO;
using System.Windows;

namespace Fenvalix.MainApp
{
    public static class ExtFiletypeIcons
    {
        /// <summary>
        /// Keys run from 0 to the number of EFileInterfaceType names minus one, and each value
        /// holds the raw PNG bytes.
        /// </summary>
        public static Dictionary<Int32, byte[]> IconsDict = new Dictionary<Int32, byte[]>();

        private static byte[] GetResourceFile(string resourceName)
        {
            System.Reflection.Assembly thisAssembly = System.Reflection.Assembly.GetExecutingAssembly();
            byte[] emptyByteArr = null;
            using (Stream s = thisAssembly.GetManifestResourceStream(resourceName))
            {
                // The buffer matches the stream length; if the resource name is not found,
                // GetManifestResourceStream returns null and reading Length throws.
                emptyByteArr = new byte[s.Length];
                s.Read(emptyByteArr, 0, emptyByteArr.Length);
            }

            return emptyByteArr;
        }

        public static void AssembleIcons()
        {
            // Indexes 0 to count-1 are cast to the enum, so they line up with its members only
            // when the values run from zero with no gaps.
            Int32 AppFileIcons = Enum.GetNames(typeof(EFileInterfaceType)).Length;

            // Clearing first lets repeated calls rebuild the dictionary instead of throwing on
            // duplicate keys in Add.
            IconsDict.Clear();
            for (Int32 i = 0; i < AppFileIcons; ++i)
            {
                switch ((EFileInterfaceType)i)
                {
                    case EFileInterfaceType.Fenvalix:
                        IconsDict.Add(i, ExtFiletypeIcons.GetResourceFile("Fenvalix.MainApp.Resources.fenvalix5@16px.png"));
                        break;
                    case EFileInterfaceType.Legacy:
                        IconsDict.Add(i, ExtFiletypeIcons.GetResourceFile("Fenvalix.MainApp.Resources.Legacy@16px.png"));
                        break;
                    case EFileInterfaceType.GEDCOM:
                        IconsDict.Add(i, ExtFiletypeIcons.GetResourceFile("Fenvalix.MainApp.Resources.GEDCOM@16px.png"));
                        break;
                    case EFileInterfaceType.RootsMagic:
                        IconsDict.Add(i, ExtFiletypeIcons.GetResourceFile("Fenvalix.MainApp.Resources.RootsMagic@16px.png"));
                        break;
                    case EFileInterfaceType.FHist:
                        IconsDict.Add(i, ExtFiletypeIcons.GetResourceFile("Fenvalix.MainApp.Resources.fh@16px.png"));
                        break;
                    case EFileInterfaceType.AncQuest:
                        IconsDict.Add(i, ExtFiletypeIcons.GetResourceFile("Fenvalix.MainApp.Resources.AncQuest@16px.png"));
                        break;
                    case EFileInterfaceType.FTM:
                        IconsDict.Add(i, ExtFiletypeIcons.GetResourceFile("Fenvalix.MainApp.Resources.FTM@16px.png"));
                        break;
                    // "Default"
                    case EFileInterfaceType.None:
                        IconsDict.Add(i, ExtFiletypeIcons.GetResourceFile("Fenvalix.MainApp.Resources.blank@16px.png"));
                        break;
                    // Package_FS shares the 16px blank icon with None.
                    case EFileInterfaceType.Package_FS:
                        IconsDict.Add(i, ExtFiletypeIcons.GetResourceFile("Fenvalix.MainApp.Resources.blank@16px.png"));
                        break;
                    default:
                        // Any index that matches no listed case gets the 32px blank image.
                        IconsDict.Add(i, ExtFiletypeIcons.GetResourceFile("Fenvalix.MainApp.Resources.blank@32px.png"));
                        break;
                }
            }
        }
    }
}
