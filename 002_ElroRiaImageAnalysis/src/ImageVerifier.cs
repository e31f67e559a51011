/*
 * Runs check images through two stages: a MICR read on worker threads, then an amount (CAR) read
 * by a verify service, moving each ImageAnalysisData item between four FIFO queues.
 * StartImageAnalysis queues items and starts one thread per free slot, up to MaximumThreads. Each
 * call to MonitorAnalysisJob makes one pass: it collects finished or timed-out reads, updates the
 * counters and hands items to StartVerifyJob. StartVerifyJob completes an item at once, calls the
 * direct service synchronously, or submits it to the verify server and parks it in _verifyStack,
 * which checkforVerifyResults polls. Finished items are taken out by ID through GetAnalysisResult,
 * and the per-slot arrays _jobStatus and _threadStartTime are shared by the thread-start and
 * timeout code.
 */
namespace ElroRia.ImageAnalysis
{
	// VERIFIER

	using System;
	using System.Collections.Generic;
	using System.IO;
	using System.Threading;
	using ElroRia.Data;
	using ElroRia.Data.Models;
	using ElroRia.Data.Types;
	using MelsaRia.Tools.Extensions;
	using MelsaRia.WebServices.Verify;
	using MelsaRia.WebServices.VerifyDirect;
	using System.Xml;
	using System.Collections;
	using MelsaRia.WebServices;

	/// <summary>
	/// Verifier object
	/// </summary>
	public class ImageVerifier
	{
		/// <summary>
		/// Public counters updated as items move on: MicrCompleted and MicrSuccess in
		/// MonitorAnalysisJob, CarCompleted and CarSuccess in checkforVerifyResults, CarRequests in
		/// StartVerifyJob; the constructor resets all five to zero.
		/// </summary>
		public int MicrCompleted;
		public int CarCompleted;
		public int MicrSuccess;
		public int CarSuccess;
		public int CarRequests;
		/// <summary>
		/// Upper bound on worker slots; it sizes the per-slot arrays, so MaximumThreads is capped
		/// to it in the constructor.
		/// </summary>
		private const int MaximumPermittedThreads = 64;
		/// <summary>
		/// This is measured from the last result received for any item, or from when items are
		/// sent with none pending, not per item. After 90
		/// seconds with no result at all, every item still waiting is moved to the completed queue.
		/// </summary>
		private const int MaxCarDelay = 90; //seconds

		/// <summary>
		/// Verify contexts added after each successful server submission; CancelVerifyJobs cancels
		/// each one and then empties the list.
		/// </summary>
		private List<VerifyContext> _contextItemBatchList = new List<VerifyContext>();
		/// <summary>
		/// Status per worker slot, indexed by ImageAnalysisData.Thread; a slot counts as free for a
		/// new job whenever its status is anything but Active.
		/// </summary>
		private ImageAnalyzerJobStatus[] _jobStatus = new ImageAnalyzerJobStatus[ImageVerifier.MaximumPermittedThreads];
		/// <summary>
		/// Batch id taken from the verifier at construction; it prefixes every item identifier sent
		/// to the server.
		/// </summary>
		private string _itemBatch;
		/// <summary>
		/// Options from _verify.SetOptions; they gate verification in MonitorAnalysisJob (Count
		/// &gt;= 1) and supply the Include flags for direct jobs.
		/// </summary>
		private VerifyOptions _vOptions;
		/// <summary>
		/// Reference point for the MaxCarDelay timeout; reset when a result is matched and when an
		/// item is sent while _verifyStack is empty.
		/// </summary>
		private DateTime _lastResultTime;

		#region Private Variables

		private Thread[] _thread = new Thread[ImageVerifier.MaximumPermittedThreads];
		/// <summary>
		/// Start time per slot, compared against TimeoutSecondsForMicrRead by both timeout methods.
		/// </summary>
		private DateTime[] _threadStartTime = new DateTime[ImageVerifier.MaximumPermittedThreads];
		/// <summary>
		/// Despite the names, all four are FIFO queues: _jobStack holds items waiting for a slot,
		/// _activeStack items being read, _verifyStack items waiting on server results,
		/// _completedStack finished items for GetAnalysisResult.
		/// </summary>
		private Queue<ImageAnalysisData> _activeStack;
		private Queue<ImageAnalysisData> _verifyStack;
		private Queue<ImageAnalysisData> _jobStack;
		private Queue<ImageAnalysisData> _completedStack;
		/// <summary>
		/// Actual slot count, from 1 to MaximumPermittedThreads; every slot loop runs over this
		/// many entries.
		/// </summary>
		private int MaximumThreads;
		private AnalyzeOptions _analyzeOptions;
		private Verify _verify;
		private Logger _logger;

		ImageReaderWriter _imageReaderWriter;

		#endregion

		/// <summary>
		/// Initializes a new instance of the <see cref="ImageVerifier"/> class.
		/// </summary>
		/// <param name="isMultithread">if set to <c>true</c> Perform multi-threading.</param>
		/// <param name="analyzeOptions">The analyze options.</param>
		/// <param name="verifyUrl">The verify URL.</param>
		/// <param name="imageReaderWriter">ImageReaderWriter to use to access image files</param>
		public ImageVerifier(bool isMultithread, AnalyzeOptions analyzeOptions, string verifyUrl, ImageReaderWriter imageReaderWriter)
		{
			#region Initialize

			// analyze Options cannot be NULL
			if (analyzeOptions == null) 
			{
				throw new ArgumentNullException("analyzeOptions", "The analyze options settings must be provided.");
			}

			if (analyzeOptions.SystemSettings == null)
			{
				throw new Exception("System Settings are not set in AnalyzeOptions for SingleItemAnalysis");
			}

			this._analyzeOptions = analyzeOptions;
			this._logger = new Logger(AuditType.CaptureImages);

			// A failure to build the verify wrapper is logged rather than thrown, so construction
			// carries on.
			try
			{
				_verify = new Verify(_analyzeOptions, verifyUrl, null);
			}
			catch (Exception ex)
			{
				_logger.LogErrorMessage(ex, "ElroRia cannot create CAR working directories. Cannot perform verify.");
			}

			//reset processing counters
			this.MicrCompleted = 0;
			this.CarCompleted = 0;
			this.MicrSuccess = 0;
			this.CarSuccess = 0;
			this.CarRequests = 0;

			//initialize stacks for data tasks...
			_jobStack = new Queue<ImageAnalysisData>();
			_activeStack = new Queue<ImageAnalysisData>();
			_completedStack = new Queue<ImageAnalysisData>();			
			_verifyStack = new Queue<ImageAnalysisData>();

			CancelVerifyJobs();

			// A new item batch id is taken once per instance, so every item this verifier submits
			// shares it.
			IVerify verifier = CreateVerify();
			_itemBatch = verifier.NewItemBatch;
			_vOptions = _verify.SetOptions();
			_logger.TechyInfo = string.Format("Options {0}", _vOptions.OptionsString);
			_logger.LogInformationMessage(string.Format("New item set {0}", _itemBatch));

			// set the max threads
			if (isMultithread)
			{
				// Example: 8 processors give 8 slots and 96 give 64; single-threaded mode uses one
				// slot, so items are read one at a time.
				MaximumThreads = Environment.ProcessorCount;
				if (MaximumThreads > ImageVerifier.MaximumPermittedThreads)
				{
					MaximumThreads = ImageVerifier.MaximumPermittedThreads;
				}
			}
			else
			{
				MaximumThreads = 1;
			}

			// Only the first MaximumThreads slots are set; the slot loops never index beyond them.
			for (int i = 0; i < MaximumThreads; i++)
			{
				_jobStatus[i] = ImageAnalyzerJobStatus.NotStarted;
			}

			// Starts the no-result timeout clock at construction.
			_lastResultTime = DateTime.Now;
			this._imageReaderWriter = imageReaderWriter;

			#endregion
		}

		/// <summary>
		/// Each call asks the Verify class for a fresh IVerify client; the methods here create one
		/// per operation rather than keeping one.
		/// </summary>
		public IVerify CreateVerify()
		{
			return Verify.CreateVerify(null);
		}

		/// <summary>
		/// Determines whether [has verifier results].
		/// </summary>
		/// <returns>
		///   <c>true</c> if [has verifier results]; otherwise, <c>false</c>.
		/// </returns>
		public bool checkforVerifyResults()
		{
			var hasResults = false;
			var logger = new Logger(AuditType.CaptureImages);

			try
			{
				logger.Subject = "Verify Results";				
				// Precondition: _verifyStack is not empty, since Queue.Dequeue throws on an empty
				// queue (MonitorAnalysisJob checks the count first). The head item only lends its
				// vContext to the query and is put straight back at the tail.
				ImageAnalysisData imageAnalysisResult = _verifyStack.Dequeue();
				if (imageAnalysisResult == null) return false;
				_verifyStack.Enqueue(imageAnalysisResult);

				var verifier = this.CreateVerify();
				var results = verifier.ItemsResults(imageAnalysisResult.vContext);
				// The method returns true whenever the server reported at least one result, even
				// if every result is then skipped.
				if (results.ResultItemCount > 0)
				{
					hasResults = true;
					foreach (VerifyResult result in results.Results)
					{
						try
						{
							if (!result.ResultsFound)
							{
								continue;
							}

							if (result.Context == null || string.IsNullOrEmpty(result.Context.ItemIdentifier))
							{
								logger.LogWarningMessage("Skipping item. No context.");
								continue;
							}

							// The identifier has the form batch_ID built in StartVerifyJob; the
							// matching item is removed from _verifyStack here, so each result
							// completes at most one item.
							imageAnalysisResult = DequeueVerifyStack(result.Context.ItemIdentifier);
							if (imageAnalysisResult == null)
							{
								logger.LogWarningMessage("Skipping item. No image analysis data from verify stack.");
								continue;
							}

							// Any matched result, success or error, restarts the MaxCarDelay
							// clock.
							_lastResultTime = DateTime.Now;

							if (result.ReturnCode == VerifyReturnCode.Success)
							{
								if (result.ResultsFound)
								{
									logger.Benchmark = imageAnalysisResult.VerifyDuration;
									imageAnalysisResult.JobStatus = ImageAnalyzerJobStatus.CarComplete;
									// The amount is set from the CAR value before the confidence
									// check, so low-confidence amounts are kept on the item too.
									imageAnalysisResult.Item.Amount = Convert.ToDecimal(result.CAR.Value);

									logger.Benchmark = imageAnalysisResult.VerifyDuration;
									if (result.Context != null)
									{
										logger.TechyInfo = string.Format(
											"CarConfidenceThreshold:{0} Context:{1} VerifyBatch:{2} VerifyIdentifier:{3} VerifyHandle:{4} ",
											_analyzeOptions.CarConfidenceThreshold,
											result.Context.Context,
											result.Context.ItemBatch,
											result.Context.ItemIdentifier,
											result.Context.ItemHandle);									 
									}

									// Example: threshold 60 and CAR 12.50 at confidence 75 count
									// as a success; the same value at confidence 40, or a zero
									// amount at any confidence, is only logged as low confidence.
									if (result.CAR.Confidence >= _analyzeOptions.CarConfidenceThreshold && imageAnalysisResult.Item.Amount > 0)
									{
										CarSuccess++;
										logger.LogInformationMessage(imageAnalysisResult.Item.Id, AuditType.CaptureImages, string.Format("Received good CAR ({0:C} conf {1})", result.CAR.Value, result.CAR.Confidence));
									}
									else
									{
										logger.LogInformationMessage(imageAnalysisResult.Item.Id, AuditType.CaptureImages, string.Format("Received CAR with low confidence ({0:C} conf {1})", result.CAR.Value, result.CAR.Confidence));
									}

									// Results are copied, the amount status is set, then the item
									// is completed; CarCompleted counts both confidence outcomes.
									CopyVerifyResultsToItem(result, imageAnalysisResult);
									_verify.DetermineItemAmountStatus(imageAnalysisResult, false);
									_completedStack.Enqueue(imageAnalysisResult);
									CarCompleted++;
								}
								else
								{
									logger.LogInformationMessage(string.Format("Verifier not finished for item batch {0} on {1}", result.Context.ItemBatch, result.Context.Context));
									_verifyStack.Enqueue(imageAnalysisResult);
								}
							}
							else
							{
								logger.LogErrorMessage("Error with result " + result.ReturnCode.ToString());
								// A non-success return code excludes the item, flags its amount as
								// an error and records the code and message on its context before
								// completing it.
								imageAnalysisResult.Item.ItemStatus = (int)ItemStatus.Exclusion;
								imageAnalysisResult.Item.AddFocus<AmountFocus>(AmountFocus.Error);
								string errorMessage = string.Format("Warning: Item {0} encountered an error in the image verifier and will not be included in the results. (Technical Details:{1}).",
									imageAnalysisResult.Item.FrontImagePath,
									result.Message);
								logger.TechyInfo = logger.TechyInfo + " " + result.TechyMessage;
								logger.LogWarningMessage(imageAnalysisResult.Item.Id, AuditType.CaptureImages, errorMessage);
								imageAnalysisResult.vContext.ReturnCode = result.ReturnCode;
								imageAnalysisResult.vContext.Message = result.Message;
								_completedStack.Enqueue(imageAnalysisResult);
							}

						}
						catch (Exception ex)
						{
							// Don't lose this in case there are more CAR results. Or in case the next time - we'll 
							// get a result.
							_verifyStack.Enqueue(imageAnalysisResult);
							var msg = string.Format("Result error {0}", imageAnalysisResult.vContext.ItemIdentifier);
							logger.LogErrorMessage(ex, msg);
						}
					}
				}
				// Sweep: items left in the queue marked CarComplete are promoted to Complete and
				// moved to the completed queue; all others go back to the tail.
				for (int i = 1; i <= _verifyStack.Count; i++)
				{
					imageAnalysisResult = _verifyStack.Dequeue();
					if (imageAnalysisResult.JobStatus == ImageAnalyzerJobStatus.CarComplete)
					{
						imageAnalysisResult.JobStatus = ImageAnalyzerJobStatus.Complete;
						_completedStack.Enqueue(imageAnalysisResult);
					}
					else
					{
						_verifyStack.Enqueue(imageAnalysisResult);
					}
				}

				// Example: last result at t=0 and this call at t=91 seconds gives 91 > 90, so
				// every waiting item is moved unchanged to the completed queue with an error
				// logged.
				if (DateTime.Now.Subtract(_lastResultTime).TotalSeconds > MaxCarDelay)
				{
					// The count is captured first so each waiting item is visited exactly once.
					var timedOutCount = _verifyStack.Count;
					for (int i = 1; i <= timedOutCount; i++)
					{
						var imageAnalysisData = _verifyStack.Dequeue();
						_completedStack.Enqueue(imageAnalysisData);

						logger.ItemId = imageAnalysisData.Item.Id;
						logger.TechyInfo = imageAnalysisData.vContext.ToString();
						logger.LogErrorMessage($"Results not received for item, {Path.GetFileName(imageAnalysisData.FrontImageOutPath)}. Timed out after {MaxCarDelay} seconds of receiving no results. Most likely the Verify server is down");						
					}
				}
			}catch (Exception ex)
			{
				logger.LogErrorMessage(ex, "Error retrieving verify results.");
				// Any failure is logged and rethrown wrapped in ArgumentException, so
				// MonitorAnalysisJob's handler logs it again.
				throw new ArgumentException("Error retrieving verify results", ex);
			}
			return hasResults;
		}

		/// <summary>
		/// Linear search by rotating the queue: items before the match go to the tail and the match
		/// is removed and returned. Example: [A,B,C] searched for B returns B and leaves [C,A].
		/// With no match the queue makes one full turn, ends in its original order and null is
		/// returned.
		/// </summary>
		public ImageAnalysisData DequeueVerifyStack(string itemIdentifier)
		{
			ImageAnalysisData result = null;
			for (int i = 1; i <= _verifyStack.Count; i++)
			{
				ImageAnalysisData imageAnalysisData = _verifyStack.Dequeue();

				if( imageAnalysisData.vContext.ItemIdentifier == itemIdentifier)
				{
					result = imageAnalysisData;
					break;
				}
				
				_verifyStack.Enqueue(imageAnalysisData);
			}

			return result;
		}

		/// <summary>
		/// Copies the native verify results to item.
		/// </summary>
		/// <remarks>This assumes the Item matches the contained properties on original call</remarks>
		/// <param name="vresult">The verify result.</param>
		/// <param name="analysisData">The image analysis data record.</param>
		public void CopyVerifyResultsToItem(VerifyResult vresult, ImageAnalysisData analysisData)
		{
			// Delegates to the shared Verify instance; any exception is swallowed, leaving the
			// item with whatever fields were set before it.
			try
			{
				_verify.CopyVerifyResultsToItem(vresult, analysisData);
			}
			catch
			{
				this.CreateVerify();
			}
		}

		/// <summary>
		/// Starts the verify job.
		/// </summary>
		/// <param name="imageAnalysisResult">The image analysis result.</param>
		/// <exception cref="System.Exception">Problem calling AMPVerifier: " + ex.Message</exception>
		public void StartVerifyJob(ImageAnalysisData imageAnalysisResult)
		{
			var settings = new XmlWriterSettings();

			// The benchmark starts before the branches, so VerifyDuration covers every path.
			imageAnalysisResult.StartVerifyBenchmark();

			// Branch order matters: an amount already present wins and is treated as certain
			// (CARConf 100) before the check-image and front-image tests; only an item passing all
			// three is sent for verification.
			if (imageAnalysisResult.Item.Amount > decimal.Zero)
			{
				imageAnalysisResult.JobStatus = ImageAnalyzerJobStatus.CarComplete;
				imageAnalysisResult.Item.CARConf = 100;
				_completedStack.Enqueue(imageAnalysisResult);
			}
			else if (!imageAnalysisResult.IsCheckImageDetected)
			{
				// Items not detected as checks are completed with no amount read.
				imageAnalysisResult.JobStatus = ImageAnalyzerJobStatus.Complete;
				_completedStack.Enqueue(imageAnalysisResult);
			}
			else if (imageAnalysisResult.Item.AmpLibImageFrontMissing.GetValueOrDefault() == true)
			{
				// A missing front image completes the item as an error with zero amount and
				// confidence.
				imageAnalysisResult.IsJobError = true;
				imageAnalysisResult.ErrorMessage = "Front image missing. Cannot perform verify";
				imageAnalysisResult.JobStatus = ImageAnalyzerJobStatus.Complete;
				imageAnalysisResult.Item.Amount = 0;
				imageAnalysisResult.Item.CARConf = 0;
				_completedStack.Enqueue(imageAnalysisResult);
			}
			else
			{
				// The direct service answers synchronously, so the item goes straight to the
				// completed queue; the server path instead parks it in _verifyStack until
				// checkforVerifyResults finds its result.
				if (_analyzeOptions.SystemSettings.EnableOrbographDirect)
				{
					VerifyJobUsingVerifyDirect(imageAnalysisResult);
					_completedStack.Enqueue(imageAnalysisResult);
				}
				else
				{
					// The image is read outside the try, so file errors reach the caller
					// unwrapped, while errors from the submission are rethrown as a plain
					// Exception carrying the message.
					Byte[] imageBytes = File.ReadAllBytes(imageAnalysisResult.FrontImageOutPath);
					try
					{
						settings.Indent = true;

						#region Send To VERIFY AMOUNT

						var verifier = CreateVerify();
						var verifyItemData = new VerifyItemData();
						verifyItemData.Image = imageBytes;
						verifyItemData.ItemIdentifier = imageAnalysisResult.ID.ToString();
						verifyItemData.ItemBatch = _itemBatch;
						// The identifier is overwritten to batch, underscore, ID: batch B7 and ID
						// 12 give B7_12. DequeueVerifyStack matches results on this exact string.
						verifyItemData.ItemIdentifier = verifyItemData.ItemBatch + "_" + imageAnalysisResult.ID.ToString();

						VerifyContext vcontext = verifier.StartVerifyItem(verifyItemData, _vOptions);
						if (vcontext.ReturnCode == VerifyReturnCode.Success)
						{
							CarRequests++;
							imageAnalysisResult.vContext = vcontext;
							vcontext.AddContextToItemBatchList(ref _contextItemBatchList);
							// Restarting the clock only when nothing is pending makes the
							// MaxCarDelay timeout count from the first outstanding submission, not
							// from each one.
							if (_verifyStack.Count == 0)
							{
								_lastResultTime = DateTime.Now;
							}
							_verifyStack.Enqueue(imageAnalysisResult);
						}
						else
						{
							// Rejected submissions are completed at once with zero amount and
							// confidence; a message containing Too Large gets a shorter error
							// text.
							if (vcontext.Message.Contains("Too Large"))
							{
								imageAnalysisResult.ErrorMessage = "Image is too large";
							}
							else
							{
								imageAnalysisResult.ErrorMessage = string.Format("Unable to verify item. {0}-{1}",
								vcontext.ReturnCode,
								vcontext.Message);
							}

							imageAnalysisResult.JobStatus = ImageAnalyzerJobStatus.Complete;
							imageAnalysisResult.Item.Amount = 0;
							imageAnalysisResult.Item.CARConf = 0;
							_completedStack.Enqueue(imageAnalysisResult);
						}

						#endregion
					}
					catch (Exception ex)
					{
						throw new Exception("Problem calling AMPVerifier: " + ex.Message);
					}
				}
				
			}
		}

		/// <summary>
		/// Starts the image analysis.
		/// </summary>
		/// <param name="task">The task.</param>
		/// <param name="analysisTaskData">The analysis task data.</param>
		public void StartImageAnalysis(int task, ImageAnalysisData analysisTaskData)
		{
			var loopTask = false;

			// A positive task number queues a new item under that ID; zero only drains the
			// existing queue, which is how MonitorAnalysisJob calls it.
			if (task > 0)
			{
				analysisTaskData.ID = task;
				analysisTaskData.StartAmplibBenchmark();
				_jobStack.Enqueue(analysisTaskData);
			}

			// Each pass starts at most one job, in the first non-Active slot; the loop repeats
			// while jobs remain, until a pass finds every slot busy.
			while (!loopTask && _jobStack.Count > 0)
			{
				var i = 0;
				for (; i <= MaximumThreads - 1; i++)
				{
					if (_jobStatus[i] != ImageAnalyzerJobStatus.Active)
					{
						var analyzerTask = new Analyzer(_analyzeOptions, this._imageReaderWriter, null);
						analysisTaskData = _jobStack.Dequeue();
						// Item and slot both become Active; within this class the slot leaves
						// Active only when MonitorAnalysisJob copies the item's final status into
						// it or a timeout marks it Terminated.
						analysisTaskData.JobStatus = ImageAnalyzerJobStatus.Active;
						analysisTaskData.Thread = i;
						_activeStack.Enqueue(analysisTaskData);

						var jobData = analysisTaskData;
						// The closure captures jobData, a fixed copy of the item, so the thread
						// works on the right item even though analysisTaskData is reassigned on
						// later passes.
						var myThread = new ParameterizedThreadStart(delegate (object e)
																		{
																			analyzerTask.AnalyzeImage(jobData);
																		});
						_thread[i] = new Thread(myThread);
						_jobStatus[i] = ImageAnalyzerJobStatus.Active;
						_thread[i].Start(analysisTaskData);
						_threadStartTime[i] = DateTime.Now;
						break;
					}
				}

				// i equals MaximumThreads only when the slot loop found no free slot; the call
				// then stops, sleeping 100 ms first if nothing is completed yet or the backlog
				// exceeds the slot count.
				if (i == MaximumThreads)
				{
					loopTask = true;
					if (_completedStack.Count == 0 || _jobStack.Count > MaximumThreads)
					{
						Thread.Sleep(100);
					}
				}

				// Every slot gets a timeout check after each pass.
				for (i = 0; i <= MaximumThreads - 1; i++)
				{
					this.TerminateAllLongRunningJobs(i);
				}
			}
		}

		/// <summary>
		/// Monitors the micr and verify job.
		/// </summary>
		public void MonitorAnalysisJob()
		{
			// hasTaskChanged records whether this pass started a job, sent an item to verification
			// or got verify results; it decides the sleeps at the end.
			var hasTaskChanged = false;

			// The count is taken before the loop so items re-enqueued during the pass are not
			// visited twice.
			var active_stack_count = _activeStack.Count;
			ImageAnalysisData dataTask = new ImageAnalysisData();
            try
            {
	            if (active_stack_count < MaximumThreads)
	            {
		            if (_jobStack.Count > 0)
		            {
			            this.StartImageAnalysis(0, dataTask);
			            hasTaskChanged = true;
		            }
	            }

	            // Rotates through the active queue once: finished items leave it, the others are
	            // timeout-checked and put back at the tail.
	            for (var i = 1; i <= active_stack_count; i++)
	            {
		            dataTask = _activeStack.Dequeue();
		            _logger.TechyInfo = $"Micr task dequeued. Job status:{dataTask.JobStatus}. Thread# {dataTask.Thread}. Item Id: {dataTask.Item.Id}.";

		            // now process the next task
		            if (dataTask.JobStatus == ImageAnalyzerJobStatus.Complete
		                || dataTask.JobStatus == ImageAnalyzerJobStatus.Terminated)
		            {
			            // Complete or Terminated items are both counted as MICR completions;
			            // Terminated comes from the timeout methods here.
			            _logger.Benchmark = dataTask.AmplibDuration;
			            MicrCompleted++;
			            // Example: threshold 80 and MICR confidence 85 with the front image
			            // present count as a success; exactly 80 does not, because the test is
			            // strictly greater.
			            if (dataTask.Item.AmpLibMicrLineConf > _analyzeOptions.MicrConfidenceThreshold && !dataTask.Item.AmpLibImageFrontMissing.GetValueOrDefault())
			            {
				            MicrSuccess++;
				            _logger.LogInformationMessage(dataTask.Item.Id, AuditType.CaptureImages, $"MICR successfully completed. {dataTask.Item.MicrLine} conf {dataTask.Item.AmpLibMicrLineConf}");
			            }
			            else
			            {
				            _logger.LogInformationMessage(dataTask.Item.Id, AuditType.CaptureImages, $"MICR completed low confidence. {dataTask.Item.MicrLine} conf {dataTask.Item.AmpLibMicrLineConf}");
			            }

			            // Copying the item's final status into its slot frees the slot for
			            // StartImageAnalysis.
			            _jobStatus[dataTask.Thread] = dataTask.JobStatus;
			            // Verification runs only with a front image, amount capture enabled and at
			            // least one verify option; otherwise the item is completed after the MICR
			            // read.
			            if (!dataTask.Item.AmpLibImageFrontMissing.GetValueOrDefault()
			                && _analyzeOptions.CaptureAmounts
			                && _vOptions.Count >= 1)
			            {
				            this.StartVerifyJob(dataTask);
				            hasTaskChanged = true;

				            if (!string.IsNullOrEmpty(dataTask.ErrorMessage))
				            {
					            this._logger.LogErrorMessage(dataTask.ErrorMessage);
				            }
			            }
			            else
			            {
				            _completedStack.Enqueue(dataTask);
			            }


			            // Refills the slot just freed from the waiting queue.
			            if (_jobStack.Count > 0)
			            {
				            this.StartImageAnalysis(0, dataTask);
			            }
		            }
		            else
		            {
			            // Unfinished items get a per-item timeout check; if it fires they are
			            // marked Terminated and handled on the next pass.
			            TerminateLongRunningJob(dataTask);
			            _activeStack.Enqueue(dataTask);
		            }
	            }

	            // The count is checked first because checkforVerifyResults requires a non-empty
	            // queue.
	            if (_verifyStack.Count > 0 && checkforVerifyResults())
	            {
		            hasTaskChanged = true;
	            }


	            // Sleeps 500 ms when nothing happened but reads and verifications are still
	            // outstanding, so repeated calls do not spin.
	            if (!hasTaskChanged && _activeStack.Count > 0
	                && _verifyStack.Count > 0)
	            {
		            Thread.Sleep(500);
	            }

	            if (hasTaskChanged && _activeStack.Count == 0 && _verifyStack.Count > 10)
	            {
		            // give it a sec for complete stack to fill up
		            Thread.Sleep(1000);
	            }

            }
            catch (Exception ex)
            {
                // All exceptions from the pass are logged and not rethrown.
                _logger.LogErrorMessage(ex, AuditType.CaptureImages, "Error occurred in verify.");
            }
		}

		/// <summary>
		/// Gets the analysis result.
		/// </summary>
		/// <param name="taskNumber">The task number.</param>
		/// <param name="results">The results.</param>
		/// <returns></returns>
		public bool GetAnalysisResult(int taskNumber, ref ImageAnalysisData results)
		{
			var stackSize = _completedStack.Count;
			if (stackSize == 0)
			{
				return false;
			}

			// Searches the completed queue by rotation; a match is removed and true returned.
			// Example: [3,5,7] searched for 5 requeues 3, returns 5 and leaves [7,3]. On a miss
			// results still refers to the last item examined, which stays in the queue, so only
			// the return value shows whether results is valid.
			for (int i = 1; i <= stackSize; i++)
			{
				results = _completedStack.Dequeue();
				if (results.ID == taskNumber)
				{
					return true;
				}

				_completedStack.Enqueue(results);
			}

			return false;
		}

		/// <summary>
		/// Cancels the verify jobs.
		/// </summary>
		/// <returns></returns>
		private bool CancelVerifyJobs()
		{
			// Returns false if any cancel fails or the server throws; the list is cleared after
			// the loop even when single cancels failed, but not when an exception stops it.
			var methodStatus = true;
			var logger = new Logger(AuditType.CaptureImages);

			var verifier = this.CreateVerify();

			try
			{
				foreach (var vcontext in _contextItemBatchList)
				{
					var returnCode = verifier.CancelItems(vcontext);
					if (returnCode != VerifyReturnCode.Success)
					{
						methodStatus = false;
						logger.LogErrorMessage(
							string.Format(
								"Error cancelling verify items in {0} for {1}. {2}",
								vcontext.ItemBatch,
								vcontext.Context,
								returnCode));
					}
				}

				_contextItemBatchList.Clear();
			}
			catch (Exception ex)
			{
				methodStatus = false;
				logger.LogErrorMessage(ex, "The Verify Server is not responding");
			}

			return methodStatus;

		}

		/// <summary>
		/// Terminates the long running job.
		/// </summary>
		/// <param name="analysisResult">The analysis result.</param>
		private void TerminateLongRunningJob(ImageAnalysisData analysisResult)
		{
			// Thread holds the slot index set by StartImageAnalysis; an index beyond the arrays is
			// ignored.
			var jobNumber = analysisResult.Thread;
			if (jobNumber > _threadStartTime.Length - 1)
			{
				return;
			}

			var dateDifference = DateTime.Now.Subtract(_threadStartTime[jobNumber]);
			// Example: timeout 30 and a slot started 45 seconds ago mark both slot and item
			// Terminated, so MonitorAnalysisJob treats the item as finished on its next pass.
			if (dateDifference.TotalSeconds > _analyzeOptions.TimeoutSecondsForMicrRead)
			{
				_jobStatus[analysisResult.Thread] = ImageAnalyzerJobStatus.Terminated;
				var errorMessage = string.Format(
					"Amplib took too long to attempt to read Micr ({0} seconds, and maximum allowed time is {1}). Request was terminated. (Item Id: {2})",
					dateDifference.TotalSeconds,
					_analyzeOptions.TimeoutSecondsForMicrRead,
					analysisResult.Item.Id);
				analysisResult.JobStatus = ImageAnalyzerJobStatus.Terminated;
				analysisResult.IsJobError = true;
				analysisResult.ErrorMessage = errorMessage;
				_logger.LogTechyMessage(analysisResult.Item.Id, AuditType.CaptureImages, errorMessage);
			}
		}

		/// <summary>
		/// Terminates all long running job.
		/// </summary>
		/// <param name="jobNumber">The job number.</param>
		private void TerminateAllLongRunningJobs(int jobNumber)
		{
			if (jobNumber > _jobStatus.Length - 1)
			{
				return;
			}

			// Only Active slots are checked; the first active item on an expired slot gets the
			// Terminated status and error text, and the search stops there.
			if (_jobStatus[jobNumber] == ImageAnalyzerJobStatus.Active)
			{
				var dateDifference = DateTime.Now.Subtract(_threadStartTime[jobNumber]);
				if (dateDifference.TotalSeconds > _analyzeOptions.TimeoutSecondsForMicrRead)
				{
					_jobStatus[jobNumber] = ImageAnalyzerJobStatus.Terminated;
					foreach (var analysisData in _activeStack)
					{
						if (analysisData.Thread == jobNumber)
						{
							var errorMsg =
								string.Format(
								"Amplib took too long to attempt to read Micr ({0} seconds). Request was terminated. (Item Id: {1})",
								dateDifference.TotalSeconds,
								analysisData.Item.Id);
							analysisData.ErrorMessage = errorMsg;
							analysisData.IsJobError = true;
							analysisData.JobStatus = ImageAnalyzerJobStatus.Terminated;
							_logger.LogTechyMessage(analysisData.Item.Id, AuditType.CaptureImages, errorMsg);

							return;
						}
					}
				}
			}
		}

		/// <summary>
		/// Verifies the item directly with the Orbograph service.
		/// </summary>
		/// <param name="analysisResult">The image analysis result.</param>
		private void VerifyJobUsingVerifyDirect(ImageAnalysisData analysisResult)
		{
			var logger = new Logger(AuditType.CaptureImages);

			try
			{
				if (analysisResult == null)
				{
					throw new Exception("ImageAnalysisData not set for Verify Direct");
				}

				// Simulator mode fills the item with fixed values and returns without reading the
				// image; an existing non-zero amount is kept.
				if (this._analyzeOptions.SystemSettings.EnableOrbographSimulator)
				{
					analysisResult.Item.CARConf = 99;
					analysisResult.Item.CAR = 99.99M;
					analysisResult.JobStatus = ImageAnalyzerJobStatus.CarComplete;
					analysisResult.Item.VerifyMicrLine = null;
					analysisResult.Item.VerifyMicrLineConf = 0;
					if(analysisResult.Item.Amount == 0)
						analysisResult.Item.Amount = analysisResult.Item.CAR;

					analysisResult.Item.ItemDate = DateTime.Now;
					analysisResult.Item.ItemDateConf = 99;
					analysisResult.Item.LAR = null;
					analysisResult.Item.LARConf = 0;
					analysisResult.Item.Serial = "999999";
					analysisResult.Item.SerialConf = 99;
					analysisResult.Item.SignatureExists = true;
					analysisResult.Item.SignatureExistsConf = 99;
					analysisResult.Item.PayeeName = "SIMULATED PAYEE";
					analysisResult.Item.PayeeNameConf = 99;
					analysisResult.Item.PayorName = "SIMULATED PAYOR";
					analysisResult.Item.PayorNameConf = 99;			
					analysisResult.Item.DateAdded = DateTime.Now;
					_verify.DetermineItemAmountStatus(analysisResult, false);
					logger.LogInformationMessage("Simulated Verify Direct item information");
					return;
				}

				// CAR fields are zeroed before calling so a failed call does not leave earlier
				// values on the item.
				var imageBytes = File.ReadAllBytes(analysisResult.FrontImageOutPath);
				analysisResult.Item.CARConf = 0;
				analysisResult.Item.CAR = 0;

				JobResult jr = new JobResult();
				

				// The loop makes OrboRetries + 1 attempts: with OrboRetries 2, attempts 0, 1 and 2
				// run, the warnings read 1 of 2 and 2 of 2, and only the last failure logs an
				// error. A successful result breaks out at once.
				for (int i = 0; i <= _analyzeOptions.SystemSettings.OrboRetries; i++)
				{
					try
					{
						var jt = new JobTask();
						jt.IncludeCAR = true;
						jt.AmountHint = 0;
						jt.IncludeCheckDate = this._vOptions.IncludeCheckDate;
						jt.IncludePayor = this._vOptions.IncludePayor;
						jt.IncludePayee = this._vOptions.IncludePayee;
						jt.IncludeSignatureExists = this._vOptions.IncludeSignatureExists;
						jt.IncludeSerial = this._vOptions.IncludeSerial;

						// The version must be exactly 1.6 or, ignoring case, 4.x; any other value
						// fails every attempt.
						if (this._analyzeOptions.SystemSettings.OrbographVersion == "1.6")
						{
							var ojob = new OrbographJob16(_analyzeOptions.SystemSettings.OrboEnableStaticCredentials, _analyzeOptions.SystemSettings.OrboShowPI, _analyzeOptions.SystemSettings.OrboUrl, _analyzeOptions.SystemSettings.OrboBindingType, _analyzeOptions.SystemSettings.OrboSecurityMode, _analyzeOptions.SystemSettings.OrboMessageEncoding);
							jr = ojob.ExecuteJob(jt, imageBytes);
						}
						else if (this._analyzeOptions.SystemSettings.OrbographVersion.ToLower() == "4.x")
						{
							var ojob = new OrbographJob4x(this._analyzeOptions.SystemSettings.OrboEnableStaticCredentials, this._analyzeOptions.SystemSettings.OrboShowPI, this._analyzeOptions.SystemSettings.OrboUrl, this._analyzeOptions.SystemSettings.OrboBindingType, this._analyzeOptions.SystemSettings.OrboSecurityMode, this._analyzeOptions.SystemSettings.OrboMessageEncoding);
							jr = ojob.ExecuteJob(jt, imageBytes);
						}
						else
						{
							throw new Exception("Orbograph version should be 1.6 or 4.x");
						}

						if (jr == null) 
						{
							throw new Exception("Orbograph result is null");
						}

						if (jr.ResultCode != JobResultCode.Success) 
						{
							throw new Exception(jr.ResultCode + " " + jr.Message);
						}
						break;
					}
					catch (Exception risingError)
					{
						logger.TechyInfo = "OrboUrl:" + this._analyzeOptions.SystemSettings.OrboUrl + " BindingType:" + this._analyzeOptions.SystemSettings.OrboBindingType + " BindingType:" + this._analyzeOptions.SystemSettings.OrboSecurityMode + " BindingType:" + this._analyzeOptions.SystemSettings.OrboMessageEncoding + " " + risingError.DeepMessage();
						if (i == _analyzeOptions.SystemSettings.OrboRetries)
						{
							logger.LogErrorMessage("Error verifying item with Orbograph. Please manually enter the check amount.");
						}
						else
						{
							logger.LogWarningMessage($"Retrying Orbograph... {i + 1} of {_analyzeOptions.SystemSettings.OrboRetries} retries");
						}

					}
				}
				// After the loop jr holds the last result received, or the initial empty JobResult
				// if no call returned one; a non-success code lowers the status from CarComplete
				// to Complete and keeps the service message, but the fields are still copied.
				analysisResult.JobStatus = ImageAnalyzerJobStatus.CarComplete;
				if (jr == null)
				{
					throw new Exception("Unable to get Orbograph result");
				}

				if(jr.ResultCode != JobResultCode.Success)
				{
					analysisResult.ErrorMessage = jr.Message;
					analysisResult.JobStatus = ImageAnalyzerJobStatus.Complete;
				}

				CopyVerifyDirectResults(jr, ref analysisResult);
				_verify.DetermineItemAmountStatus(analysisResult, false);

			}catch(Exception ex)
			{
				// Failures are recorded on the item and logged but not rethrown, so StartVerifyJob
				// still moves the item to the completed queue.
				analysisResult.ErrorMessage = "Orbograph service is not responding. " + ex.Message;
				logger.LogErrorMessage(ex, "Orbograph service is not responding");
				
			}
		}

		/// <summary>
		/// Maps a direct-service result onto the item; Amount is taken from CAR only while it is
		/// still zero, so an amount already on the item wins. The date conversion is told whether
		/// the first currency is USD. Fields set before an exception keep their new values; the
		/// error is logged, not thrown.
		/// </summary>
		public void CopyVerifyDirectResults(JobResult orboResult, ref ImageAnalysisData imageAnalysisData)
		{
			try
			{
				imageAnalysisData.Item.VerifyMicrLine = null;
				imageAnalysisData.Item.VerifyMicrLineConf = 0;
				imageAnalysisData.Item.CAR = orboResult.CARAmount;
				if(imageAnalysisData.Item.Amount == 0)
					imageAnalysisData.Item.Amount = imageAnalysisData.Item.CAR;

				imageAnalysisData.Item.ItemDate = orboResult.CheckDate.ToDateTimeOrNull(_analyzeOptions.SystemSettings.Currency1 == CurrencyType.USD); 
				imageAnalysisData.Item.ItemDateConf = orboResult.CheckDateConf;
				imageAnalysisData.Item.CARConf = orboResult.CARConf;
				imageAnalysisData.Item.LAR = null;
				imageAnalysisData.Item.LARConf = 0;
				imageAnalysisData.Item.Serial = orboResult.Serial;
				imageAnalysisData.Item.SerialConf = orboResult.SerialConf;
				imageAnalysisData.Item.SignatureExists = orboResult.SignatureExists.ConvertFromBoolean3();
				imageAnalysisData.Item.SignatureExistsConf = orboResult.SignatureExistsConf;
				imageAnalysisData.Item.PayeeName = orboResult.PayeeName;
				imageAnalysisData.Item.PayeeNameConf = orboResult.PayeeNameConf;
				imageAnalysisData.Item.PayorName = orboResult.PayorName;
				imageAnalysisData.Item.PayorNameConf = orboResult.PayorNameConf;
				imageAnalysisData.Item.DateAdded = DateTime.Now;
				
			}
			catch (Exception ex)
			{
				this._logger.LogErrorMessage(ex, "Cannot copy verifier results.");
			}
		}
	}
}
