/*
 * Scores fingerprint data against the records that TryGetFmrs extracts from stored CBEFF data,
 * using the SecuGen matcher. PerformAuthentication builds an ANSI 378 template from the
 * fingerprint, matches it against each record and returns the highest score, or 0 when no record
 * is found. Any SDK call that reports an error aborts the match through CheckError.
 */
using System;
using System.Collections.Generic;
using SecuGen.FDxSDKPro.Windows;

namespace Evsator.Application.Framework
{
  internal class SecuGenVerificationController : BaseVerificationController
  {
    public SecuGenVerificationController(IApplicationFramework framework) : base(framework) { }

    public override string Matcher => "SecuGen";

    public override int DefaultThreshold => 55;

    protected override float PerformAuthentication(ICollection<byte[]> cbeffs, byte[] fingerprint)
    {
      SGFingerPrintManager manager = new SGFingerPrintManager();
      CheckError(manager.InitEx(258, 336, 500), "initialize finger print manager");
      CheckError(manager.SetTemplateFormat(SGFPMTemplateFormat.ANSI378), "set template format");
      
      int maxTemplateSize = 0;
      CheckError(manager.GetMaxTemplateSize(ref maxTemplateSize), "get template size");

      byte[] p1Template = new byte[maxTemplateSize];
      CheckError(manager.CreateTemplate(fingerprint, p1Template), "create template");
      
      var fmrs = TryGetFmrs(cbeffs, true, true);
      var maxScore = 0;
      foreach (var fmr in fmrs)
      {
        int score = 0;
        CheckError(manager.GetAnsiMatchingScore(p1Template, 0, fmr, 0, ref score), "perform match");
        maxScore = Math.Max(maxScore, score);
      }
      
      return (maxScore);
    }
    
    private static void CheckError(int error, string action)
    {
      // Every non-zero SDK result becomes an exception naming the failed step and the SGFPMError
      // value.
      if (error != (int) SGFPMError.ERROR_NONE)
        throw new Exception("Could not " + action + ": " + (SGFPMError) error);
    }
  }
}
