// Stands in for the native Ax9Lib64.dll (Windows, can't be had): the entry points Ax9LibNet's
// P/Invoke declarations (014 src/X9Lib/Native/Ax9Lib64.cs) call. File jobs do their real work
// here; image recognition (MICR read from images, camera, MICR match, image quality) belongs
// to the imaging licence tiers and answers LicenseRequired; the licence calls answer "not
// licensed" always.
using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using MelsaRia.X9Lib;

namespace Ax9Lib
{
    static unsafe class Exports
    {
        const int Success = 0, Error = 1;

        static Job Read(IntPtr file, Params* p, Params2* p2 = null, Conversions* c = null)
        {
            var j = new Job
            {
                Source = Ansi.FilePath(Ansi.Str(file)),
                Dest = Ansi.FilePath(Ansi.Get(p->szDestFileName, 512)),
                Aux = Ansi.FilePath(Ansi.Get(p->szAuxFileName, 512)),
                Pick = Ansi.FilePath(Ansi.Get(p->szPickFileName, 512)),
                Report = Ansi.FilePath(Ansi.Get(p->szReportFileName, 512)),
                Data = Ansi.Get(p->szData, Math.Clamp(p->nDataLength, 0, 3072) is var n && n > 0 ? n : 3072),
                DestinationRouting = Ansi.Get(p->szDestinationRouting, 16),
                CreatorRouting = Ansi.Get(p->szCreatorRouting, 16),
                CreatorDate = Ansi.Get(p->szCreatorDate, 16),
                Sequence = Ansi.Get(p->arSequence, 16).Trim(),
                Account = Ansi.Get(p->arAccount, 21).Trim(),
                CashLetter = p->nCashLetter, Bundle = p->nBundle, Item = p->nItem, Record = p->nRecord,
                Field = p->nField, Occurrence = p->nOccurrence, FileSet = p->nFileSet,
                MaxBundleItems = p->nMaxBundleItems, Version61Dest = p->nVersion61Dest,
                ConvertImages = p->bConvertImages != 0, Fed = p->bFed != 0, RepairImages = p->bRepairImages != 0,
                SingleImageTiff = p->eTiffOutput == 1,
            };
            if (p->callback != IntPtr.Zero)
            {
                var cb = (delegate* unmanaged[Cdecl]<int, int, int, int, byte*, int>)p->callback;
                j.Progress = (total, current, text) =>
                {
                    var b = System.Text.Encoding.UTF8.GetBytes(text + "\0");
                    fixed (byte* t = b) return cb(total, current, 1, 1, t) != (int)X9ProgressStatus.Stop;
                };
            }
            if (p2 != null)
            {
                j.ItemScheme = (X9TotalingScheme)p2->CreditItemTotalScheme;
                j.AmountScheme = (X9TotalingScheme)p2->CreditAmountTotalScheme;
                j.ImageScheme = (X9TotalingScheme)p2->CreditImageTotalScheme;
                j.Add26 = p2->bAdd26ForCredit != 0;
                j.Add28 = p2->bAdd28ForCredit != 0;
                j.AddCreditImages = (X9YesNoOrDefault)p2->AddCreditImages;
                j.DepositorRouting = Ansi.Get(p2->szDepositorRouting, 16);
                j.DepositorName = Ansi.Get(p2->szDepositorName, 64);
                j.DepositorDate = Ansi.Get(p2->szDepositorDate, 16);
                j.FixedTextType = p2->FixedLengthTextFileType;
                j.ReplaceNulls = p2->ReplaceNullsWithSpace != 0;
                j.CorrectMicr = p2->bCorrectMicr != 0;
            }
            if (c != null)
            {
                j.ToChar = (X9CharType)c->convertToChar;
                j.ToByte = (X9ByteOrder)c->convertToByte;
                // X9Qualifier passes its TIFF byte order as a Boolean: True (-1) is Intel
                j.TiffByte = c->convertTiffToByte == -1 ? X9ByteOrder.Intel : (X9ByteOrder)c->convertTiffToByte;
            }
            return j;
        }

        /// <summary>Runs the job and hands its text and count back in szData and nDataLength; keepExtension: see Engine.Run.</summary>
        static int Do(string what, Params* p, Job j, Func<X9Result> job, bool keepExtension = false)
        {
            int rc = Engine.Run(what + " " + j.Source, () =>
            {
                if (!j.Progress(1, 0, what)) throw new X9Exception(X9Result.Error, "Cancelled");
                var r = job();
                j.Progress(1, 1, what);
                return r;
            }, j.Source, keepExtension);
            // a job without text hands back an empty szData (the caller reads it, e.g. as Correct All's error list)
            Ansi.Set(p->szData, 3072, j.OutData ?? "");
            p->nDataLength = j.OutCount >= 0 ? j.OutCount : (j.OutData ?? "").Length;
            return rc;
        }

        static int NotAvailable(string what) =>
            Engine.Run(what, () => throw new X9Exception(X9Result.FunctionNotAvailable, what + " is not available in the Ax9Lib stand-in"));

        // ---------------------------------------------------------------- set-up, trace, messages

        [UnmanagedCallersOnly(EntryPoint = "ax9SetWorkDir")]
        static int SetWorkDir(IntPtr dir) { Engine.WorkDir = Ansi.FilePath(Ansi.Str(dir)); return Success; }

        [UnmanagedCallersOnly(EntryPoint = "x9TraceEnable")]
        static int TraceEnable(int state, IntPtr file) { Engine.TraceFile = state != 0 ? Ansi.FilePath(Ansi.Str(file)) : null; return Success; }

        [UnmanagedCallersOnly(EntryPoint = "x9TraceMessage")]
        static int TraceMessage(IntPtr message) { Engine.Trace(Ansi.Str(message)); return Success; }

        [UnmanagedCallersOnly(EntryPoint = "x9TraceError")]
        static int TraceError(IntPtr message) { Engine.Trace("ERROR " + Ansi.Str(message)); return Success; }

        [UnmanagedCallersOnly(EntryPoint = "ax9MessageText")]
        static int MessageText(int number, Params* p)
        {
            var text = Messages.Text(number);
            if (text == null) return Error;
            Ansi.Set(p->szData, 3072, text);
            p->nDataLength = text.Length;
            return Success;
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9GetFileVersion")]
        static int FileVersion(byte* name, int* m1, int* m2, int* n1, int* n2)
        {
            Ansi.Set(name, 100, "libAx9Lib64.so 1.0.0.0");
            *m1 = 1; *m2 = 0; *n1 = 0; *n2 = 0;
            return Success;
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9GetAmplibFileVersionInfo")]
        static int AmplibVersion(byte* name, int* fileVersion, int* m1, int* m2, int* n1, int* n2) => (int)X9Result.MissingDll;

        // ---------------------------------------------------------------- licence: never licensed

        [UnmanagedCallersOnly(EntryPoint = "ax9GetLicenseInfo")]
        static int LicenseInfo(int* expires, int* flags)
        {
            *expires = -1;
            new Span<int>(flags, 32).Clear();
            return Success;
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9GetAmplibLicenseInfo")]
        static int AmplibLicenseInfo(int* flags) { new Span<int>(flags, 32).Clear(); return Success; }

        [UnmanagedCallersOnly(EntryPoint = "ax9GetLicenseAvailability2020")]
        static int LicenseAvailability(int product, IntPtr primary, IntPtr secondary, int* type, int size, byte* info)
        {
            *type = (int)LicAvailability.NotAvailable;
            Ansi.Set(info, size, $"Product {product} is not licensed on this system (free version).");
            return Success;
        }

        [UnmanagedCallersOnly(EntryPoint = "ampRefreshLicense")]
        static int RefreshLicense(IntPtr primary, IntPtr secondary) => (int)X9Result.SystemIsNotLicensed;

        [UnmanagedCallersOnly(EntryPoint = "ax9SecurityEnableAppsFile2020")]
        static int EnableApps(IntPtr file, int product, IntPtr user, uint p1, uint p2, IntPtr primary, IntPtr secondary) => (int)X9Result.SystemIsNotLicensed;

        [UnmanagedCallersOnly(EntryPoint = "ax9SecurityEnableAppsFileWc2020")]
        static int EnableAppsWc(IntPtr file, int product, IntPtr user, uint p1, uint p2, IntPtr primary, IntPtr secondary) => (int)X9Result.SystemIsNotLicensed;

        [UnmanagedCallersOnly(EntryPoint = "ax9RoamingUsersAvailable")]
        static int RoamingUsers(int product, int* roaming, int* available) { *roaming = 0; *available = 0; return (int)X9Result.SystemIsNotLicensed; }

        // ---------------------------------------------------------------- imaging tier: not licensed

        [UnmanagedCallersOnly(EntryPoint = "ax9MicrMatch")]
        static int MicrMatch(IntPtr a, IntPtr b, IntPtr c, IntPtr d, IntPtr e, IntPtr image, int len, IntPtr tough, IntPtr conf, int* minConf, int* total, int* asterisks, int* corrected, IntPtr n1, IntPtr n2, IntPtr n3, IntPtr n4, IntPtr n5) => (int)X9Result.LicenseRequired;

        [UnmanagedCallersOnly(EntryPoint = "ax9ReadCamera")]
        static int ReadCamera(IntPtr image, int len, IntPtr options, IntPtr micrLine, IntPtr camera, IntPtr micr) => (int)X9Result.LicenseRequired;

        [UnmanagedCallersOnly(EntryPoint = "ax9ReadMicr")]
        static int ReadMicr(IntPtr image, int len, IntPtr micr) => (int)X9Result.LicenseRequired;

        // ---------------------------------------------------------------- formats

        [UnmanagedCallersOnly(EntryPoint = "x9BaseFormat")]
        static int BaseFormat(int format) => format % 20;

        [UnmanagedCallersOnly(EntryPoint = "X9FormatHasCreditImages")]
        static int FormatHasCreditImages(int format) => HasCreditImages(format);

        /// <summary>Credit (61) records carry images in every credit format but the Wells 936 family (base 5).</summary>
        public static int HasCreditImages(int format) => format > 0 && format % 20 != 5 ? 1 : 0;

        // ---------------------------------------------------------------- file facts, fields, TOC

        [UnmanagedCallersOnly(EntryPoint = "ax9ItemsInFile")]
        static int ItemsInFile(Params* p, IntPtr file, int* items, int* cashLetters, int* records, long* amount)
        {
            var name = Ansi.FilePath(Ansi.Str(file));
            return Engine.Run("ItemsInFile " + name, () =>
            {
                var rc = Engine.ItemsInFile(name, out var i, out var c, out var r, out var a);
                *items = i; *cashLetters = c; *records = r; *amount = a;
                return rc;
            });
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9HeaderInFile")]
        static int HeaderInFile(Params* p, IntPtr file, byte* test, byte* destRouting, byte* origRouting, byte* destName, byte* origName, byte* date, byte* time, byte* modifier)
        {
            var name = Ansi.FilePath(Ansi.Str(file));
            return Engine.Run("HeaderInFile " + name, () =>
            {
                var h = Engine.Load(name).Records[0];
                if (h.Type != "01") throw new X9Exception(X9Result.IOError, "No file header (01) in " + name);
                var outs = new (IntPtr, int)[] { ((IntPtr)test, 3), ((IntPtr)destRouting, 4), ((IntPtr)origRouting, 5), ((IntPtr)destName, 9), ((IntPtr)origName, 10), ((IntPtr)date, 6), ((IntPtr)time, 7), ((IntPtr)modifier, 11) };
                foreach (var (buffer, field) in outs) Ansi.Set((byte*)buffer, 120, h.Get(field));
                return X9Result.Success;
            });
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9GetFieldEx")]
        static int GetFieldEx(IntPtr file, Params* p, Params2* p2)
        {
            var j = Read(file, p, p2);
            return Do("GetField", p, j, () => Engine.GetField(Engine.Load(j.Source), j));
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9SetFieldEx")]
        static int SetFieldEx(IntPtr file, Params* p, Params2* p2)
        {
            var j = Read(file, p, p2);
            return Do("SetField", p, j, () => InPlace(j, f => Engine.SetField(f, j)));
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9SetAllEx")]
        static int SetAllEx(IntPtr file, Params* p, Params2* p2)
        {
            var j = Read(file, p, p2);
            return Do("SetAll", p, j, () => InPlace(j, f => Engine.SetAll(f, j)));
        }

        /// <summary>Changes the file where it is, or writes the changed copy to the destination when one is given.</summary>
        static X9Result InPlace(Job j, Func<X9File, X9Result> change)
        {
            var f = Engine.Load(j.Source);
            var rc = change(f);
            if (rc == X9Result.Success) Engine.Save(f, j.Dest.Length > 0 ? j.Dest : j.Source, j);
            return rc;
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9LoadTOCEx")]
        static int LoadToc(IntPtr file, Params* p, Params2* p2, int* count, nuint* handle)
        {
            var j = Read(file, p, p2);
            return Do("LoadTOC", p, j, () => { *handle = (nuint)Engine.LoadToc(j.Source, out var n); *count = n; return X9Result.Success; });
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9GetFieldTOCEx")]
        static int GetFieldToc(IntPtr file, Params* p, Params2* p2, int count, nuint handle)
        {
            var j = Read(file, p, p2);
            return Do("GetFieldTOC", p, j, () => Engine.GetField(Engine.Toc((long)handle, j.Source), j));
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9SetFieldTOCEx")]
        static int SetFieldToc(IntPtr file, Params* p, Params2* p2, int count, nuint handle)
        {
            var j = Read(file, p, p2);
            return Do("SetFieldTOC", p, j, () =>
            {
                var f = Engine.Toc((long)handle, j.Source);
                var rc = Engine.SetField(f, j);
                Engine.Save(f, j.Source, j);
                return rc;
            });
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9UnLoadTOC")]
        static int UnloadToc(nuint handle) { Engine.UnloadToc((long)handle); return Success; }

        // ---------------------------------------------------------------- balance

        [UnmanagedCallersOnly(EntryPoint = "ax9BalanceFileEx")]
        static int BalanceFile(IntPtr file, Params* p, Params2* p2)
        {
            var j = Read(file, p, p2);
            return Do("Balance", p, j, () => InPlace(j, f => { Engine.Balance(f, j, true); return X9Result.Success; }));
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9TestBalanceFileEx")]
        static int TestBalanceFile(IntPtr file, Params* p, Params2* p2)
        {
            var j = Read(file, p, p2);
            return Do("TestBalance", p, j, () => Engine.Balance(Engine.Load(j.Source), j, false) ? X9Result.Success : X9Result.X91_conversion_error_unable_to_balance_but_complete);
        }

        // ---------------------------------------------------------------- rewriting

        [UnmanagedCallersOnly(EntryPoint = "ax9Read937Write937_3")]
        static int Convert937(IntPtr file, Params* p, Params2* p2, Conversions* c)
        {
            var j = Read(file, p, p2, c);
            // format 15 with EBCDIC, big-endian records and little-endian images is the UCD conversion
            bool ucd = j.Version61Dest == 15 && j.ToChar == X9CharType.Ebcdic && j.ToByte == X9ByteOrder.Motorola && j.TiffByte == X9ByteOrder.Intel && !j.ConvertImages && !j.CorrectMicr;
            return Do("Convert937", p, j, () => ucd ? Engine.ConvertToUcd(j) : Engine.Convert937(j), true);
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9Read937Write937LimitBU")]
        static int LimitBundles(IntPtr file, Params* p, Conversions* c)
        {
            var j = Read(file, p, null, c);
            return Do("LimitBundles", p, j, () => Engine.LimitBundles(j));
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9Read937Write937MergeCLEx")]
        static int MergeCashLetters(IntPtr file, Params* p, Params2* p2, Conversions* c)
        {
            var j = Read(file, p, p2, c);
            return Do("MergeCashLetters", p, j, () => Engine.Merge(j, true));
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9Read937Write937MergeBUEx")]
        static int MergeBundles(IntPtr file, Params* p, Params2* p2, Conversions* c)
        {
            var j = Read(file, p, p2, c);
            return Do("MergeBundles", p, j, () => Engine.Merge(j, false));
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9Merge")]
        static int Merge(IntPtr file, Params* p)
        {
            var j = Read(file, p);
            return Do("Merge", p, j, () => Engine.MergeFiles(j, new[] { j.Source }.Concat(Lines(j.Aux))));
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9MergeFiles")]
        static int MergeFiles(IntPtr file, Params* p)
        {
            var j = Read(file, p);
            return Do("MergeFiles", p, j, () => Engine.MergeFiles(j, Lines(j.Source)));
        }

        static string[] Lines(string listFile)
        {
            if (!File.Exists(listFile)) throw new X9Exception(X9Result.AuxillaryFileNotSet, "List file not found: " + listFile);
            return File.ReadAllLines(listFile).Select(l => l.Trim()).Where(l => l.Length > 0).ToArray();
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9SplitBundle")]
        static int SplitBundle(IntPtr file, Params* p) { var j = Read(file, p); return Do("SplitBundle", p, j, () => Engine.Split(j, false)); }

        [UnmanagedCallersOnly(EntryPoint = "ax9SplitCashLetter")]
        static int SplitCashLetter(IntPtr file, Params* p) { var j = Read(file, p); return Do("SplitCashLetter", p, j, () => Engine.Split(j, true)); }

        [UnmanagedCallersOnly(EntryPoint = "ax9CopyItem")]
        static int CopyItem(IntPtr file, Params* p) => Items(file, p, "CopyItem", true, false);

        [UnmanagedCallersOnly(EntryPoint = "ax9DeleteItem")]
        static int DeleteItem(IntPtr file, Params* p) => Items(file, p, "DeleteItem", false, false);

        [UnmanagedCallersOnly(EntryPoint = "ax9CopyList")]
        static int CopyList(IntPtr file, Params* p) => Items(file, p, "CopyList", true, true);

        [UnmanagedCallersOnly(EntryPoint = "ax9DeleteList")]
        static int DeleteList(IntPtr file, Params* p) => Items(file, p, "DeleteList", false, true);

        [UnmanagedCallersOnly(EntryPoint = "ax9SelectItem937")]
        static int SelectItem(IntPtr file, Params* p) => Items(file, p, "SelectItem937", true, false);

        [UnmanagedCallersOnly(EntryPoint = "ax9SelectList937")]
        static int SelectList(IntPtr file, Params* p) => Items(file, p, "SelectList937", true, true);

        /// <summary>Copy keeps, delete drops, the item given or the items of the list (aux) file; the output name comes back in szAuxFileName.</summary>
        static int Items(IntPtr file, Params* p, string what, bool keep, bool list)
        {
            var j = Read(file, p);
            int rc = Do(what, p, j, () => Engine.Select(j, list ? Engine.ReadPick(j.Aux) : new() { (j.CashLetter, j.Bundle, j.Item) }, keep));
            if (rc == Success && !list) Ansi.Set(p->szAuxFileName, 512, j.OutData);
            return rc;
        }

        // ---------------------------------------------------------------- CSV, text, NSF

        [UnmanagedCallersOnly(EntryPoint = "ax9Read937WriteCsvEx")]
        static int WriteCsv(IntPtr file, Params* p, Params2* p2) { var j = Read(file, p, p2); return Do("WriteCsv", p, j, () => Formats.ToCsv(j)); }

        [UnmanagedCallersOnly(EntryPoint = "ax9ReadCsvWrite937Ex")]
        static int ReadCsv(IntPtr file, Params* p, Params2* p2, Conversions* c) { var j = Read(file, p, p2, c); return Do("ReadCsv", p, j, () => Formats.FromCsv(j)); }

        [UnmanagedCallersOnly(EntryPoint = "ax9Read937WriteFixedLengthText")]
        static int WriteText(IntPtr file, Params* p, Params2* p2) { var j = Read(file, p, p2); return Do("WriteFixedLengthText", p, j, () => Formats.ToFixedText(j)); }

        [UnmanagedCallersOnly(EntryPoint = "ax9Read937WriteNsfBlob")]
        static int WriteNsfBlob(IntPtr file, Params* p) { var j = Read(file, p); return Do("WriteNsfBlob", p, j, () => Formats.ToNsf(j, true)); }

        [UnmanagedCallersOnly(EntryPoint = "ax9Read937WriteNsfSit")]
        static int WriteNsfSit(IntPtr file, Params* p) { var j = Read(file, p); return Do("WriteNsfSit", p, j, () => Formats.ToNsf(j, false)); }

        [UnmanagedCallersOnly(EntryPoint = "ax9ReadNsfSitWrite937")]
        static int ReadNsf(IntPtr file, Params* p, Conversions* c) { var j = Read(file, p, null, c); return Do("ReadNsf", p, j, () => Formats.FromNsf(j)); }

        // ---------------------------------------------------------------- qualification, correction

        /// <summary>Without a usage mask: the record format, the X9.100-181 image rules, missing images and the balance.</summary>
        [UnmanagedCallersOnly(EntryPoint = "ax9ExchangeReady3")]
        static int ExchangeReady(IntPtr file, Params* p, Params2* p2)
        {
            var j = Read(file, p, p2);
            j.Tests = Ttp.RecordFormat | Ttp.Rules181 | Ttp.ImageMissing | Ttp.Balance;
            return Do("ExchangeReady", p, j, () => Engine.Qualify(j, out _, out _));
        }

        /// <summary>The tests of the usage mask; the image quality (IQA) mask needs the imaging licence.</summary>
        [UnmanagedCallersOnly(EntryPoint = "ax9ExchangeReady4")]
        static int ExchangeReadyEx(IntPtr file, Params* p, Params2* p2, Exchange* e)
        {
            var j = Read(file, p, p2);
            j.Tests = e->nUsageMask;
            j.ShouldBeChar = (X9CharType)e->eShouldBeChar;
            j.ShouldBeByte = (X9ByteOrder)e->eShouldBeByte;
            return Do("ExchangeReady", p, j, () =>
            {
                if (e->nUsageMaskIqa != 0) throw new X9Exception(X9Result.LicenseRequired, "The image quality tests need the imaging licence");
                var rc = Engine.Qualify(j, out var bad, out var items);
                e->nNonConformingCount = bad;
                e->nItemCount = items;
                return rc;
            });
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9BadCharCorrectionEx")]
        static int BadCharCorrection(IntPtr file, Params* p, Params2* p2, IntPtr endorse, Conversions* c)
        {
            var j = Read(file, p, p2, c);
            return Do("BadCharCorrection", p, j, () => Engine.BadCharCorrection(j));
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9NotCorrectablePickList")]
        static int NotCorrectable(IntPtr file, Params* p) { var j = Read(file, p); return Do("NotCorrectablePickList", p, j, () => Engine.NotCorrectable(j)); }

        [UnmanagedCallersOnly(EntryPoint = "ax9NotCorrectablePickListEx")]
        static int NotCorrectableEx(IntPtr file, Params* p, int type) { var j = Read(file, p); return Do("NotCorrectablePickList", p, j, () => Engine.NotCorrectable(j)); }

        // ---------------------------------------------------------------- MICR text, character sets, text files

        [UnmanagedCallersOnly(EntryPoint = "ax9MicrParse")]
        static int MicrParse(IntPtr source, IntPtr translator, byte* aux, byte* epc, byte* route, byte* onus, byte* amount)
        {
            var rc = Micr.Parse(Ansi.Str(source), Ansi.Str(translator), out var fields);
            var outs = new[] { (IntPtr)aux, (IntPtr)epc, (IntPtr)route, (IntPtr)onus, (IntPtr)amount };
            for (int i = 0; i < 5; i++) if (outs[i] != IntPtr.Zero) Ansi.Set((byte*)outs[i], 64, fields[i]);
            return (int)rc;
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9AccountCheckTransParse")]
        static int AccountCheckTrans(IntPtr onus, IntPtr aux, byte* account, byte* check, byte* transcode)
        {
            Micr.AccountCheckTrans(Ansi.Str(onus), Ansi.Str(aux), out var a, out var c, out var t);
            Ansi.Set(account, 21, a);
            Ansi.Set(check, 20, c);
            Ansi.Set(transcode, 120, t);
            return Success;
        }

        /// <summary>The account of the on-us field by the layout in szData; the on-us and aux on-us buffers stay as given.</summary>
        [UnmanagedCallersOnly(EntryPoint = "ax9AccountParse")]
        static int AccountParse(Params* p, byte* onus, int nOnus, byte* aux, int nAux, byte* account, int nAccount, byte* notAccount, int nNotAccount, int* type, int nType)
        {
            var layout = Ansi.Get(p->szData, 3072);
            var onusText = Ansi.Get(onus, nOnus);
            return Engine.Run("AccountParse " + onusText, () =>
            {
                Micr.AccountParse(layout, onusText, out var a, out var n);
                Ansi.Set(account, nAccount, a);
                Ansi.Set(notAccount, nNotAccount, n);
                return X9Result.Success;
            });
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9EBCDIC_to_ASCII")]
        static void EbcdicToAscii(char* chars, int length)
        {
            var b = new byte[1];
            for (int i = 0; i < length; i++) { b[0] = (byte)chars[i]; chars[i] = X9File.Decode(b, 0, 1, true)[0]; }
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9ASCII_to_EBCDIC")]
        static void AsciiToEbcdic(char* chars, int length)
        {
            for (int i = 0; i < length; i++) chars[i] = (char)X9File.Encode(((char)(byte)chars[i]).ToString(), true)[0];
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9PrependLine")]
        static int PrependLine(IntPtr file, IntPtr dest, IntPtr line)
        {
            string source = Ansi.FilePath(Ansi.Str(file)), output = Ansi.FilePath(Ansi.Str(dest)), text = Ansi.Str(line);
            return Engine.Run("PrependLine " + source, () =>
            {
                var body = File.ReadAllBytes(source);
                using var s = new FileStream(output, FileMode.Create);
                s.Write(System.Text.Encoding.Latin1.GetBytes(text + "\n"));
                s.Write(body);
                return X9Result.Success;
            });
        }

        [UnmanagedCallersOnly(EntryPoint = "ax9RemoveFirstLine")]
        static int RemoveFirstLine(IntPtr file, IntPtr dest)
        {
            string source = Ansi.FilePath(Ansi.Str(file)), output = Ansi.FilePath(Ansi.Str(dest));
            return Engine.Run("RemoveFirstLine " + source, () =>
            {
                var body = File.ReadAllBytes(source);
                int nl = Array.IndexOf(body, (byte)'\n');
                File.WriteAllBytes(output, nl < 0 ? new byte[0] : body.AsSpan(nl + 1).ToArray());
                return X9Result.Success;
            });
        }

        // ---------------------------------------------------------------- calls the stand-in does not do

        [UnmanagedCallersOnly(EntryPoint = "ax9PrintReadyEx")] static int PrintReady(IntPtr f, IntPtr p, IntPtr p2) => NotAvailable("ax9PrintReadyEx");
        [UnmanagedCallersOnly(EntryPoint = "ax9FindPickEx")] static int FindPick(IntPtr f, IntPtr p, IntPtr p2) => NotAvailable("ax9FindPickEx");
        [UnmanagedCallersOnly(EntryPoint = "ax9ReturnFindList")] static int ReturnFindList(IntPtr f, IntPtr p, IntPtr c) => NotAvailable("ax9ReturnFindList");
        [UnmanagedCallersOnly(EntryPoint = "ax9Read937WriteMal")] static int WriteMal(IntPtr f, IntPtr p) => NotAvailable("ax9Read937WriteMal");
        [UnmanagedCallersOnly(EntryPoint = "ax9ReadMalWrite937")] static int ReadMal(IntPtr f, IntPtr p) => NotAvailable("ax9ReadMalWrite937");
        [UnmanagedCallersOnly(EntryPoint = "ax9Read937Write180")] static int Write180(IntPtr f, IntPtr p) => NotAvailable("ax9Read937Write180");
        [UnmanagedCallersOnly(EntryPoint = "ax9Append937")] static int Append937(IntPtr f, IntPtr p) => NotAvailable("ax9Append937");
        [UnmanagedCallersOnly(EntryPoint = "ax9Prepend937")] static int Prepend937(IntPtr f, IntPtr p) => NotAvailable("ax9Prepend937");
        [UnmanagedCallersOnly(EntryPoint = "ax9AppendCsv")] static int AppendCsv(IntPtr f, IntPtr p) => NotAvailable("ax9AppendCsv");
        [UnmanagedCallersOnly(EntryPoint = "ax9PrependCsv")] static int PrependCsv(IntPtr f, IntPtr p) => NotAvailable("ax9PrependCsv");
        [UnmanagedCallersOnly(EntryPoint = "ax9SelectItemCsv")] static int SelectItemCsv(IntPtr f, IntPtr p) => NotAvailable("ax9SelectItemCsv");
        [UnmanagedCallersOnly(EntryPoint = "ax9SelectListCsv")] static int SelectListCsv(IntPtr f, IntPtr p) => NotAvailable("ax9SelectListCsv");
        [UnmanagedCallersOnly(EntryPoint = "ax9ReturnList")] static int ReturnList(IntPtr f, IntPtr p, IntPtr c) => NotAvailable("ax9ReturnList");
        [UnmanagedCallersOnly(EntryPoint = "ax9ReturnItem")] static int ReturnItem(IntPtr f, IntPtr p, IntPtr c) => NotAvailable("ax9ReturnItem");
        [UnmanagedCallersOnly(EntryPoint = "ax9Return")] static int Return(IntPtr f, IntPtr p, IntPtr c) => NotAvailable("ax9Return");
        [UnmanagedCallersOnly(EntryPoint = "ax9ReturnToForward")] static int ReturnToForward(IntPtr f, IntPtr p, IntPtr c) => NotAvailable("ax9ReturnToForward");
        [UnmanagedCallersOnly(EntryPoint = "ax9ReturnToForwardFindList")] static int ReturnToForwardFindList(IntPtr f, IntPtr p, IntPtr c) => NotAvailable("ax9ReturnToForwardFindList");
        [UnmanagedCallersOnly(EntryPoint = "ax9ReturnToForwardList")] static int ReturnToForwardList(IntPtr f, IntPtr p, IntPtr c) => NotAvailable("ax9ReturnToForwardList");
        [UnmanagedCallersOnly(EntryPoint = "ax9ReturnToForwardItem")] static int ReturnToForwardItem(IntPtr f, IntPtr p, IntPtr c) => NotAvailable("ax9ReturnToForwardItem");
        [UnmanagedCallersOnly(EntryPoint = "ax9TypeTest")] static int TypeTest(IntPtr f, IntPtr p, IntPtr c) => NotAvailable("ax9TypeTest");
        [UnmanagedCallersOnly(EntryPoint = "ax9Read937EndorseEx")] static int Endorse(IntPtr f, IntPtr p, IntPtr p2, IntPtr e, IntPtr c) => NotAvailable("ax9Read937EndorseEx");
        [UnmanagedCallersOnly(EntryPoint = "ax9Read937WriteSOP")] static int WriteSop(IntPtr f, IntPtr p) => NotAvailable("ax9Read937WriteSOP");
        [UnmanagedCallersOnly(EntryPoint = "ax9Read937WriteNsfMit")] static int WriteNsfMit(IntPtr f, IntPtr p) => NotAvailable("ax9Read937WriteNsfMit");
        [UnmanagedCallersOnly(EntryPoint = "ax9CutterSortEx")] static int CutterSort(IntPtr f, IntPtr p, IntPtr p2) => NotAvailable("ax9CutterSortEx");
        [UnmanagedCallersOnly(EntryPoint = "ax9Sort")] static int Sort(IntPtr f, IntPtr p) => NotAvailable("ax9Sort");
        [UnmanagedCallersOnly(EntryPoint = "ax9SortPayor")] static int SortPayor(IntPtr f, IntPtr p) => NotAvailable("ax9SortPayor");
        [UnmanagedCallersOnly(EntryPoint = "ax9SortBofd")] static int SortBofd(IntPtr f, IntPtr p) => NotAvailable("ax9SortBofd");
        [UnmanagedCallersOnly(EntryPoint = "ax9SortBofdAccountEx")] static int SortBofdAccount(IntPtr f, IntPtr p, IntPtr p2) => NotAvailable("ax9SortBofdAccountEx");
        [UnmanagedCallersOnly(EntryPoint = "ax9GroupAccount")] static int GroupAccount(IntPtr f, IntPtr p) => NotAvailable("ax9GroupAccount");
        [UnmanagedCallersOnly(EntryPoint = "ax9SortMicr")] static int SortMicr(IntPtr f, IntPtr p, IntPtr s) => NotAvailable("ax9SortMicr");
        [UnmanagedCallersOnly(EntryPoint = "ax9SortDups")] static int SortDups(IntPtr f, IntPtr p, IntPtr n, int s, IntPtr e) => NotAvailable("ax9SortDups");
        [UnmanagedCallersOnly(EntryPoint = "ax9SortDupsWithoutAmount")] static int SortDupsNoAmount(IntPtr f, IntPtr p, IntPtr n, int s, IntPtr e) => NotAvailable("ax9SortDupsWithoutAmount");
        [UnmanagedCallersOnly(EntryPoint = "ax9SortItems")] static int SortItems(IntPtr f, IntPtr p) => NotAvailable("ax9SortItems");
        [UnmanagedCallersOnly(EntryPoint = "ax9TemplateEx")] static int Template(IntPtr f, IntPtr l, IntPtr p, IntPtr p2, IntPtr c) => NotAvailable("ax9TemplateEx");
        [UnmanagedCallersOnly(EntryPoint = "ax9Verify937WriteNsfBlob")] static int Verify(IntPtr f, int m, int n, IntPtr p) => NotAvailable("ax9Verify937WriteNsfBlob");
        [UnmanagedCallersOnly(EntryPoint = "ax9DupFileTest")] static int DupTest(IntPtr f, IntPtr h, IntPtr p) => NotAvailable("ax9DupFileTest");
        [UnmanagedCallersOnly(EntryPoint = "ax9DupFileTestAdd")] static int DupTestAdd(IntPtr f, IntPtr h, IntPtr p) => NotAvailable("ax9DupFileTestAdd");
    }
}
