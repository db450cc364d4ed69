/*
 * Reads a text file from the app's Assets folder and returns its lines in order; the class is
 * registered as the Android ITranslationFileService for the Xamarin.Forms DependencyService.
 */
using Android.App;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using System.Collections.Generic;
using System.IO;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.TranslationFile))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid
{
    public class TranslationFile : ITranslationFileService
    {
        public List<string> LoadTranslationFile(string filename)
        {
            // The StreamReader below disposes this stream. If no asset has this name, Open throws.
            Stream stream = Application.Context.Assets.Open(filename);
            var translationResult = new List<string>();
            using (var reader = new StreamReader(stream))
            {
                // An empty asset gives an empty list.
                while (!reader.EndOfStream)
                {
                    translationResult.Add(reader.ReadLine());
                }
            }
            return translationResult;
        }
    }
}
