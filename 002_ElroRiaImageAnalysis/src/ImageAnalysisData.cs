using ElroRia.Data.Models;
using MelsaRia.Tools;
using MelsaRia.WebServices.Verify;

namespace ElroRia.ImageAnalysis
{
    /// <summary>
    /// ElroRia 專屬的影像驗證 Job 資料
    /// </summary>
    public class ImageAnalysisData
    {
        /// <summary>
        /// ElroRia Item
        /// </summary>
        public int ID { get; set; }

        /// <summary>
        /// 分析執行緒
        /// </summary>
        public int Thread { get; set; }

        /// <summary>
        /// 影像分析狀態
        /// </summary>
        public ImageAnalyzerJobStatus JobStatus { get; set; }

        /// <summary>
        /// 是否有任務去辨識失敗，如果有，已經 Log 紀錄過
        /// </summary>
        public bool IsJobError { get; set; }

        /// <summary>
        /// 該次辨識失敗則有訊息
        /// </summary>
        public string ErrorMessage { get; set; }

        /// <summary>
        /// 影像分析後，Front 圖片輸出位置 (vp3/1/temp2 => ..); JobStatus == Finish，就會有值
        /// </summary>
        public string FrontImageOutPath { get; set; }

        /// <summary>
        /// 影像分析後，Rear 圖片輸出位置 (vp3/2/temp3 => ..); JobStatus == Finish，就會有值
        /// </summary>
        public string RearImageOutPath { get; set; }

        /// <summary>
        /// 進行驗證來源資料 Item，包含地址、Code Line、樣板...
        /// </summary>
        public Item Item { get; set; }

        /// <summary>
        /// 如果有辨識到 Coupon，則為該金額數量；預設為 0
        /// </summary>
        public double CouponAmount { get; set; }

        /// <summary>
        /// 如果有辨識到 Coupon，則為該 Coupon Account；預設為空字串
        /// </summary>
        public string CouponAccount { get; set; }

        /// <summary>
        /// 是否有辨識到 Coupon 區塊
        /// </summary>
        public bool IsCouponDetected { get; set; }

        /// <summary>
        /// 是否有辨識到 照片 或是 Image
        /// </summary>
        public bool IsCheckImageDetected { get; set; }

        /// <summary>
        /// 在 VerifyJob 流程產生的 VerifyContext
        /// </summary>
        public VerifyContext vContext { get; set; }

        /// <summary>
        /// 是否有信封
        /// </summary>
        public bool IsEnvelopeDetected { get; set; }

        /// <summary>
        /// 表示軟體是否反光修正，或是距離修正
        /// </summary>
        public bool IsMicrCorrected { get; set; }

        /// <summary>
        /// 表示如果是修正過，左右面位置會不同
        /// 反之為 false
        /// </summary>
        public bool IsDifferentPage { get; set; }

        /// <summary>
        /// Two separate timers so the Verify and Amplib steps can run and be measured independently
        /// of each other.
        /// </summary>
        private Benchmark vBenchmark;
        private Benchmark amplibBenchmark;

        /// <summary>
        /// constructor
        /// </summary>
        public ImageAnalysisData()
        {
            // Created up front so callers can read vContext before the VerifyJob flow replaces it,
            // without a null check.
            vContext = new VerifyContext();
            vBenchmark = new Benchmark();
            amplibBenchmark = new Benchmark();
            // These flags stay false unless a step sets them; IsDifferentPage is only expected to
            // be true when IsMicrCorrected is.
            IsMicrCorrected = false;
            IsDifferentPage = false;
            // A new job starts as NotStarted with no error; FrontImageOutPath and RearImageOutPath
            // stay null until the job reaches Finish.
            JobStatus = ImageAnalyzerJobStatus.NotStarted;
            IsJobError = false;
        }

        /// <summary>
        /// VerifyDirect Benchmark Start
        /// </summary>
        public void StartVerifyBenchmark()
        {
            // Call before reading VerifyDuration, since the duration comes from this timer's
            // start.
            vBenchmark.Start();
        }

        /// <summary>
        /// VerifyDirect Duration
        /// </summary>
        public string VerifyDuration
        {
            // The " (async)" suffix marks the time as measured around an asynchronous step, so
            // this text is for display and not for parsing.
            get { return vBenchmark.Duration + " (async)"; }
        }

        /// <summary>
        /// Amplib Benchmark Start
        /// </summary>
        public void StartAmplibBenchmark()
        {
            // Call before reading AmplibDuration; this timer is independent of the Verify timer.
            amplibBenchmark.Start();
        }

        /// <summary>
        /// Amplib Duration
        /// </summary>
        public string AmplibDuration
        {
            get { return amplibBenchmark.Duration + " (async)"; }
        }
    }
}
