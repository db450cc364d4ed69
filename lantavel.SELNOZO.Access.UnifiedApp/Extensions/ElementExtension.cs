using Xamarin.Forms;
using System.IO;
using System.Threading;
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using System.Collections;
using System.Collections.Generic;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using System.Linq;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;

namespace lantavel.SELNOZO.Access.UnifiedApp.Extensions
{
    internal static class ElementExtension
    {
        /// <summary>
        /// GetAbsoluteX
        /// calculate absolute x on screen
        /// </summary>
        /// <param name="visual">visual element to calculate it's absolute position</param>
        /// <returns></returns>
        internal static double GetAbsoluteX(this VisualElement visual)
        {
            // A null element gives 0 instead of throwing.
            if (visual == null)
            {
                return 0;
            }

            double x = visual.X;
            // Walks up the parents and adds each X. The walk stops at the first parent that is not
            // a VisualElement, and translations are not included.
            var parent = visual.Parent as VisualElement;
            while (parent != null)
            {
                x += parent.X;
                parent = parent.Parent as VisualElement;
            }
            return x;
        }


		/// <summary>
		/// ImageSourceToBytes
		/// </summary>
		/// <param name="imageSource">Imagesource to convert into byte representation</param>
		internal static byte[] ImageSourceToBytes(this ImageSource imageSource)
        {
            try
            {
                // Only a StreamImageSource can be read here. Any other kind throws an invalid
                // cast, which is logged, and the method returns null.
                var img = (StreamImageSource)imageSource;

                CancellationToken cancellationToken = CancellationToken.None;
                // Blocks on the async stream. This needs a stream whose Length is known, which
                // rules out network streams.
                using (Stream stream = img.Stream(cancellationToken).Result)
                {
                    var bytes = new byte[stream.Length];
                    // A single Read call can return fewer bytes than asked for, so reading repeats
                    // until the array is full or the stream ends.
                    int offset = 0;
                    int read;
                    while (offset < bytes.Length && (read = stream.Read(bytes, offset, bytes.Length - offset)) > 0)
                    {
                        offset += read;
                    }

                    return bytes;
                }
            }
            catch (Exception ex)
            {
                Singleton<Services.Logger>.Instance.Error($"ElementExtension.ImageSourceToBytes ({imageSource}) - Error: {ex.Message}");
            }

            // Callers get null whenever the conversion fails, so they have to check for it.
            return null;
        }

		/// <summary>
		/// IsNullOrEmpty
		/// </summary>
		/// <param name="list">IList to check</param>
		/// <returns>true if is null or empty</returns>
		internal static bool IsNullOrEmpty(this IList list)
		{
			if (list == null)
				return true;
			if (list.Count == 0)
				return true;
			return false;
		}


		/// <summary>
		/// RemoveType
		/// </summary>
		/// <param name="collection"><see cref="ICollection{ITicketEnrichment}"/> to iterate through</param>
		/// <param name="itemType"><see cref="BarcodeType"/> to see, if a <see cref="ICollection{ITicketEnrichment}"/> contained a specific <see cref="ITicketEnrichment"/> by barcodetype</param>
		internal static void RemoveType(this ICollection<ITicketEnrichment> collection, BarcodeType itemType)
        {
            // Removes only the first enrichment of the given type. Any further ones stay in the
            // collection.
            if (!collection.Any(x => x.IsType(itemType)))
            {
                return;
            }
            ITicketEnrichment enumerable = collection.First(x => x.IsType(itemType));
            collection.Remove(enumerable);
        }


		/// <summary>
		/// IsOnly
		/// check if a <see cref="ICollection{BarcodeType}"/> only contains a specific <see cref="BarcodeType"/>
		/// </summary>
		/// <param name="collection"><see cref="ICollection{BarcodeType}"/> for check</param>
		/// <param name="item"><see cref="BarcodeType"/> to check</param>
		/// <returns>true if the <see cref="ICollection{BarcodeType}"/> is this specific <see cref="BarcodeType"/></returns>
		internal static bool IsOnly(this ICollection<BarcodeType> collection, BarcodeType item)
        {
            // True only when the collection holds exactly one element and it equals the item. An
            // empty collection gives false.
            if (collection.Count > 1)
            {
                return false;
            }
            if (!collection.Any(x => x == item))
            {
                return false;
            }
            return true;
        }
    }
}
