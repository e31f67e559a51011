/*
 * Classifies ImageInputTypes values and lists them for selection. Each boolean helper tests
 * whether a value belongs to a fixed set of members. The Get methods return dictionaries from int
 * value to description text: GetAll delegates to EnumHelper for every member. GetForCsv,
 * GetForSingleFileUpload and GetForScanner build a new subset dictionary on each call, so a caller
 * may change its copy without affecting others.
 */
using MelsaRia.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElroRia.Data.Types
{
    public class ImageInputType
    {
        /// <summary>
        /// Differs from IsPairsOnly only by also accepting MultipageFrontBackWithDocuments, which
        /// carries rear images but is not pairs-only.
        /// </summary>
        public static bool IncludesRearImage(ImageInputTypes imageInputType)
        {
            return imageInputType == ImageInputTypes.SequentialImages ||
                   imageInputType == ImageInputTypes.DifferentImageNames ||
                   imageInputType == ImageInputTypes.MultipageFrontBack ||
                   imageInputType == ImageInputTypes.MultipageFrontBackWithDocuments;
        }

        public static bool IsMultipage(ImageInputTypes imageInputType)
        {
            return imageInputType == ImageInputTypes.MultipageFrontBack ||
                   imageInputType == ImageInputTypes.MultipageFrontOnly ||
                   imageInputType == ImageInputTypes.MultipageFrontBackWithDocuments;
        }

        public static bool IsPairsOnly(ImageInputTypes imageInputType)
        {
            return imageInputType == ImageInputTypes.SequentialImages ||
                   imageInputType == ImageInputTypes.DifferentImageNames ||
                   imageInputType == ImageInputTypes.MultipageFrontBack;
        }

        /// <summary>
        /// Tests exactly the same three members as IsMultipage, so the two return the same answer
        /// for every value; change both together to keep them in step.
        /// </summary>
        public static bool UsesTransaction(ImageInputTypes imageInputType)
        {
            return imageInputType == ImageInputTypes.MultipageFrontBack ||
                   imageInputType == ImageInputTypes.MultipageFrontOnly ||
                   imageInputType == ImageInputTypes.MultipageFrontBackWithDocuments;
        }

        public static IDictionary<int, string> GetAll()
        {
            return EnumHelper.GetAllUsingDisplayDescription<ImageInputTypes>();
        }

        public static IDictionary<int, string> GetForCsv()
        {
            return new Dictionary<int, string>
            {
                { (int)ImageInputTypes.SequentialImages, EnumHelper.GetEnumValueDescription(ImageInputTypes.SequentialImages) },
                { (int)ImageInputTypes.MultipageFrontBack, EnumHelper.GetEnumValueDescription(ImageInputTypes.MultipageFrontBack) },
                { (int)ImageInputTypes.MultipageFrontBackWithDocuments, EnumHelper.GetEnumValueDescription(ImageInputTypes.MultipageFrontBackWithDocuments) },
            };
        }

        public static IDictionary<int, string> GetForSingleFileUpload()
        {
            return new Dictionary<int, string>
            {
                { (int)ImageInputTypes.MultipageFrontBack, EnumHelper.GetEnumValueDescription(ImageInputTypes.MultipageFrontBack) },
                { (int)ImageInputTypes.MultipageFrontBackWithDocuments, EnumHelper.GetEnumValueDescription(ImageInputTypes.MultipageFrontBackWithDocuments) },
                { (int)ImageInputTypes.MultipageFrontOnly, EnumHelper.GetEnumValueDescription(ImageInputTypes.MultipageFrontOnly) },
            };
        }

        /// <summary>
        /// Only looks for DifferentImageNames among the ints. An empty list gives false, and a null
        /// list throws on Contains.
        /// </summary>
        public static bool DifferentFrontRearImageNamesApply(List<int> imageInputTypes)
        {
            if (imageInputTypes.Contains((int)ImageInputTypes.DifferentImageNames))
            {
                return true;
            }

            return false;
        }

        public static IDictionary<int, string> GetForScanner()
        {
            return new Dictionary<int, string>
            {
                { (int)ImageInputTypes.SequentialImages, EnumHelper.GetEnumValueDescription(ImageInputTypes.SequentialImages) },
            };
        }
    }
}
