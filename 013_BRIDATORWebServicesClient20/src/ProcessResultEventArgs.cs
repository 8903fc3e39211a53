/*
 * Carries a result identifier plus current and total result counts as event data; the constructor
 * sets all three, and each property stays publicly settable afterwards.
 */
using System;

namespace BRIDATOR.WebServices.Client_2_0
{
  public class ProcessResultEventArgs : EventArgs
  {
    public string ResultId
    {
      get;
      set;
    }
    public long CurrentResults
    {
      get;
      set;
    }
    public long TotalResults
    {
      get;
      set;
    }
    public ProcessResultEventArgs(string resultId,
        long current, 
        long total)
    {
      ResultId = resultId;
      CurrentResults = current;
      TotalResults = total;
    }
  }
}
