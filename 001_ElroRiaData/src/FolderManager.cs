/*
 * Creates and names the folders the application writes into: the fixed working folders from an
 * InstanceConfig, a per-day image folder and a per-batch capture folder. Folder names are made
 * unique by appending the current time in the display time zone.
 */
using ElroRia.Data.Models;
using MelsaRia.Tools.Extensions;
using System;
using System.IO;

namespace ElroRia.Data
{
    public class FolderManager
    {
        public static void CreateWorkingFolders(InstanceConfig configuration)
        {
            if(!Directory.Exists(configuration.AppDataPath))
            {
                Directory.CreateDirectory(configuration.AppDataPath);
            }
            if (!Directory.Exists(configuration.ImageFolder))
            {
                Directory.CreateDirectory(configuration.ImageFolder);
            }

            if (!Directory.Exists(configuration.OutputFolder))
            {
                Directory.CreateDirectory(configuration.OutputFolder);
            }

            // The X9Lib working folder is deleted with everything in it and recreated on each
            // call, so it always starts empty; the other folders keep their contents.
            if (Directory.Exists(configuration.X9LibWorkingPath))
            {
                Directory.Delete(configuration.X9LibWorkingPath, true);
            }
            if (!Directory.Exists(configuration.X9LibWorkingPath))
            {
                Directory.CreateDirectory(configuration.X9LibWorkingPath);
            }
        }

        public static string GetUniqueFoldername(string path, string newFolder, TimeZoneInfo displayTimeZone,
            int numberOfTries = 10)
        {
            // GetFileNameWithoutExtension drops any text after the last dot, so "run.v2" becomes
            // "run_101500". The method returns a folder name, not a full path, and after
            // numberOfTries the name may still belong to an existing folder.
            for (var i = 0; Directory.Exists(Path.Combine(path, newFolder)) && i < numberOfTries; i++)
            {
                newFolder =
                    $"{Path.GetFileNameWithoutExtension(newFolder)}_{DateTimeEx.NowInTimeZone(displayTimeZone).ToString("HHmmss")}";
            }
            return newFolder;
        }

        public static string InitializeDateFolder(string imageFolder, TimeZoneInfo timeZoneInfo)
        {
            // One folder per calendar day in the given zone, named yyyy-MM-dd; if the folder for
            // that day already exists, it is reused.
            var stringDate = DateTimeEx.NowInTimeZone(timeZoneInfo).ToString("yyyy-MM-dd");
            var newFolder = Path.Combine(imageFolder, stringDate);
            if (!Directory.Exists(newFolder))
            {
                Directory.CreateDirectory(newFolder);
            }

            return newFolder;
        }
        public static string InitializeBatchCaptureFolder(string imageFolder, Batch batch,
            TimeZoneInfo timeZoneInfo)
        {
            var folderName = $"{batch.Name}_{batch.Id}";
            folderName = GetUniqueFoldername(imageFolder, folderName, timeZoneInfo);
            var newFolder = Path.Combine(imageFolder, folderName);
            // If no unique name was found, CreateDirectory on the existing folder succeeds, and
            // that folder is shared.
            Directory.CreateDirectory(newFolder);

            return newFolder;
        }
    }
}
