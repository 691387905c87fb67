/*
 * Keeps one shared stack of Android bitmaps that can be handed out again, each wrapped in a
 * reference-counted LeasedBitmap. Release drops one lease and pushes the underlying bitmap onto
 * the stack once the count reaches zero. Get pops the most recently pushed bitmap into a new
 * lease, or returns an empty lease when the stack is empty. Recylcle recycles every stacked bitmap
 * and empties the stack. All stack access locks on the stack itself. canUseForInBitmap checks
 * whether a candidate bitmap has room for a decode with the given options.
 */
using System.Collections.Generic;
using Android.Graphics;
using Android.OS;
namespace RALNELOR.Mobile.TC2000.Droid
{
		class BitmapCache
		{
				public static BitmapCache Current;
				/// <summary>
				/// LIFO store, so the bitmap released last is handed out first; it is also the lock
				/// object for every method here.
				/// </summary>
				Stack<Bitmap> cache;

				static BitmapCache()
				{
						Current = new BitmapCache();
				}

				public BitmapCache()
				{
						cache = new Stack<Bitmap>();
				}

		/// <summary>
		/// The bitmap is pushed only by the release that brings the count to exactly zero; a second
		/// Release on the same lease takes it to -1 and pushes nothing.
		/// </summary>
		public void Release(IManagedBitmap bmp)
				{
						lock (cache)
						{
								bmp.Release();
								if (bmp.References() == 0)
								{
										cache.Push(bmp.getBitmap());
								}

						}
				}
				public void Recylcle()
				{
						lock (cache)
						{
								// After recycling, the stack is cleared, so Get never pops a
								// bitmap that was recycled here.
								foreach (var bmp in cache)
								{
										bmp.Recycle();
								}
								cache.Clear();
						}
				}

				/// <summary>
				/// A lease filled from the stack starts with one reference through SetBitmap; the
				/// empty lease starts with zero and hasBmp returns false.
				/// </summary>
				public IManagedBitmap Get(BitmapFactory.Options targetOptions)
				{
						lock (cache)
						{
								if (cache.Count > 0)
								{
										var bmp = new LeasedBitmap();
										bmp.SetBitmap(cache.Pop());
										return bmp;
								}
						}
						return new LeasedBitmap();
				}
				/// <summary>
				/// Example above API 19: OutWidth 1000, OutHeight 800 and InSampleSize 2 give
				/// 500x400; with Argb8888 that is 500*400*4 = 800000 bytes, which must not exceed
				/// the candidate's allocation. InSampleSize must be nonzero, or the division
				/// throws.
				/// </summary>
				public bool canUseForInBitmap(Bitmap candidate, BitmapFactory.Options targetOptions)
				{
						if ((int)Build.VERSION.SdkInt > 19)
						{
								int width = targetOptions.OutWidth / targetOptions.InSampleSize;
								int height = targetOptions.OutHeight / targetOptions.InSampleSize;
								int byteCount = width * height * getBytesPerPixel(candidate.GetConfig());
								return byteCount <= candidate.AllocationByteCount;
						}
						else
						{
								return candidate.Width == targetOptions.OutWidth && candidate.Height == targetOptions.OutHeight && targetOptions.InSampleSize == 1;
						}

				}

				private static int getBytesPerPixel(Bitmap.Config config)
				{
						if (config == Bitmap.Config.Argb8888)
						{
								return 4;
						}
						else if (config == Bitmap.Config.Rgb565)
						{
								return 2;
						}
						else if (config == Bitmap.Config.Argb4444)
						{
								return 2;
						}
						else if (config == Bitmap.Config.Alpha8)
						{
								return 1;
						}
						// Configs not listed here count as 1 byte per pixel.
						return 1;
				}
				/// <summary>
				/// Recycling the Android bitmap is deferred until no lease holds it. For example,
				/// with a count of 2, Recycle takes it to 1 and sets the flag, and a later Release
				/// reaching 0 then recycles it.
				/// </summary>
				private class LeasedBitmap : IManagedBitmap
				{

						private int refCounter = 0;
						private Bitmap bitmap;
						private bool _Recycled = false;
						public bool Recycled
						{
								get
								{
										return _Recycled;
								}
						}

						public LeasedBitmap()
						{
						}

						public Bitmap getBitmap()
						{
								return bitmap;
						}

						public void SetBitmap(Bitmap bmp)
						{
								refCounter++;
								bitmap = bmp;
						}

			public void Recycle()
			{
							refCounter--;
							_Recycled = true;
							if (refCounter == 0)
							{
											bitmap.Recycle();
							}
			}

						public void Release()
						{
								refCounter--;
								if (refCounter == 0 && Recycled)
								{
										bitmap.Recycle();
								}
						}

						public IManagedBitmap retain()
						{
								refCounter++;
								return this;
						}
						public int References()
						{
								return refCounter;
						}
						public bool hasBmp()
						{
								return bitmap != null;
						}
				}
		}
}
