/*
 * Tracks the progress of several tasks. Each Value keeps a clamped percentage, a text and a status
 * under its own lock, and raises events when they change. A Progress owner attaches Values and
 * re-raises their events through its own events. It derives combined figures from a snapshot copy
 * of its list: the average percentage, the text of the last attached value, and an overall status.
 * A Value built with an owner attaches itself at construction and detaches on Dispose.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace CALNORA.RS.Calravel.Framework.Utilities
{
  public class Progress
  {
    /// <summary>
    /// Handlers receive the Value that changed, both when a Value raises the event and when its
    /// owner re-raises it.
    /// </summary>
    public delegate void ProgressHandler( Progress.Value clsCaller );

    public event ProgressHandler OnProgress;
    public event ProgressHandler OnDone;
    public event ProgressHandler OnAbort;

    public enum Status : int
    {
      /// <summary>Not started</summary>
      eNOT_STARTED,
      /// <summary>Started</summary>
      eSTARTED,
      /// <summary>Done successfully</summary>
      eDONE,
      /// <summary>Aborted</summary>
      eABORTED,
    }

    //---------------------------------------------------------------
    public sealed class Value
      : IDisposable
    {
      public event ProgressHandler OnProgress;
      public event ProgressHandler OnDone;
      public event ProgressHandler OnAbort;

      /// <summary>
      /// A Value built here has no owner, so Dispose does nothing unless Attach is called
      /// separately.
      /// </summary>
      public Value( string strName )
      {
        m_strName = strName;

        m_nPercentage = 0;
        m_strText = String.Empty;
        m_eStatus = Status.eNOT_STARTED;

        m_clsOwner = null;
      }
    
      /// <summary>
      /// The name is fixed to "[Unknown]", and clsOwner must not be null. Attaching here lets the
      /// owner see every event from the first update on.
      /// </summary>
      public Value( Progress clsOwner )
      {
        m_strName = "[Unknown]";

        m_nPercentage = 0;
        m_strText = String.Empty;
        m_eStatus = Status.eNOT_STARTED;

        m_clsOwner = clsOwner;
        m_clsOwner.Attach( this );
      }

      public void Dispose()
      {
        if( m_clsOwner != null )
        {
          m_clsOwner.Detach( this );
        }
      }

      public int Percentage
      {
        set
        {
          // Events are raised while this lock is held, on the thread that sets the value.
          lock( this )
          {
            //
            // Always set status to 'started' when percentage is updated
            //
            if( m_eStatus == Status.eNOT_STARTED )
            {
              m_eStatus = Status.eSTARTED;
            }
            
            // Out-of-range input is clamped: 150 becomes 100 and -5 becomes 0. OnProgress fires
            // only when the clamped value differs, so setting 0 on a new Value marks it started
            // but raises nothing.
            int nPercentage = value;
            
            if( nPercentage < 0 )
            {
              nPercentage = 0;
            }

            if( nPercentage > 100 )
            {
              nPercentage = 100;
            }

            if( m_nPercentage != nPercentage )
            {
              m_nPercentage = nPercentage;
              OnProgress?.Invoke( this );
            }
          };
        }
        get
        {
          int nResult;
          lock( this )
          {
            nResult = m_nPercentage;
          }
          return nResult;
        }
      }

      public string Text
      {
        set
        {
          lock( this )
          {
            //
            // Always set status to 'started' when text is set
            //
            if( m_eStatus == Status.eNOT_STARTED )
            {
              m_eStatus = Status.eSTARTED;
            }

            // Assigning the same text again raises no event, though a first assignment still moves
            // the status to started.
            if( m_strText != value )
            {
              m_strText = value;
              OnProgress?.Invoke( this );
            }
          };
        }
        get
        {
          string strResult;
          lock( this )
          {
            strResult = m_strText;
          };
          return strResult;
        }
      }

      public string Name
      {
        get { return m_strName; }
      }

      public Status State
      {
        set
        {
          lock( this )
          {
            // Only eDONE and eABORTED change the status; eSTARTED and eNOT_STARTED are ignored.
            // Done and aborted exclude each other, but setting eDONE twice raises OnDone twice.
            switch( value )
            {
            case Status.eSTARTED:
              break;

            case Status.eABORTED:
              if( m_eStatus != Status.eDONE )
              {
                m_eStatus = value;
                OnAbort?.Invoke( this );
              }
              break;

            case Status.eDONE:
              if( m_eStatus != Status.eABORTED )
              {
                m_eStatus = value;
                OnDone?.Invoke( this );
              }
              break;
            }
          }
        }
        get
        {
          Status nResult;
          lock( this )
          {
            nResult = m_eStatus;
          };
          return nResult;
        }
      }

      private int m_nPercentage;
      private string m_strText;
      private Status m_eStatus;
      private string m_strName;
      
      private Progress m_clsOwner;
    }

    //---------------------------------------------------------------

    public Progress()
    {
      m_lstValues = new List<Value>();
    }

    /// <summary>
    /// There is no duplicate check. Attaching the same Value twice adds it twice, so each of its
    /// events is re-raised twice and it counts twice in the average.
    /// </summary>
    public void Attach( Value clsItem )
    {
      lock( this )
      {
        clsItem.OnAbort += new ProgressHandler( DoAborted );
        clsItem.OnDone += new ProgressHandler( DoDone );
        clsItem.OnProgress += new ProgressHandler( DoProgress );

        m_lstValues.Add( clsItem );
      }
    }

    /// <summary>
    /// Remove drops only the first occurrence. Removing a newly built delegate works because
    /// delegates match by target and method.
    /// </summary>
    public void Detach( Value clsItem )
    {
      lock( this )
      {
        m_lstValues.Remove( clsItem );

        clsItem.OnAbort -= new ProgressHandler( DoAborted );
        clsItem.OnDone -= new ProgressHandler( DoDone );
        clsItem.OnProgress -= new ProgressHandler( DoProgress );
      }
    }

    public int Percentage
    {
      get
      {
        // An empty list yields 0. Integer division truncates, so 50 and 75 average to 62.
        int nSum = 0;
        int nCount = 0;
        // Values are read outside this lock: a value raises its events inside its own lock
        foreach( Value Item in List )
        {
          nSum += Item.Percentage;
          nCount++;
        }

        if( nCount > 0 )
        {
          nSum /= nCount;
        }
        return nSum;
      }
    }

    public List<Value> List
    {
      get
      {
        List<Value> lstResult = new List<Value>();
        lock( this )
        {
          lstResult.AddRange( m_lstValues );
        };
        return lstResult;
      }
    }

    public String Text
    {
      get
      {
        string strResult = String.Empty;
        // The always-true predicate selects the last attached Value. An empty list yields an empty
        // string.
        Value Item = List.FindLast( (Value clsI) => true );
        if( Item != null )
        {
          strResult = Item.Text;
        }
        return strResult;
      }
    }

    public Status State
    {
      get
      {
        // An empty list, or one where every value is done, reports eDONE. Any aborted value wins
        // at once. A mix of done and not-started values, with none started, reports eNOT_STARTED.
        bool bAllDone = true;
        bool bAtleastOneIsStarted = false;
        foreach( Value Item in List )
        {
          switch( Item.State )
          {
          case Status.eDONE:
            break;

          case Status.eABORTED:
            return Status.eABORTED;

          case Status.eSTARTED:
            bAllDone = false;
            bAtleastOneIsStarted = true;
            break;

          case Status.eNOT_STARTED:
            bAllDone = false;
            break;

          default:
            Log.Instance().Err( "Invalid state: {0}", Item.State );
            break;
          }
        }

        if( bAllDone )
        {
          return Status.eDONE;
        }
        else if( bAtleastOneIsStarted )
        {
          return Status.eSTARTED;
        }
        else
        {
          return Status.eNOT_STARTED;
        }
      }
    }

    /// <summary>
    /// Runs on the thread of the Value that changed, inside that Value's lock.
    /// </summary>
    private void DoProgress( Value clsCaller )
    {
      OnProgress?.Invoke( clsCaller );
    }

    private void DoDone( Value clsCaller )
    {
      OnDone?.Invoke( clsCaller );
    }

    private void DoAborted( Value clsCaller )
    {
      OnAbort?.Invoke( clsCaller );
    }

    /// <summary>
    /// This list is guarded by this object's lock. Readers iterate the copy returned by List
    /// instead of the list itself.
    /// </summary>
    private List<Value> m_lstValues;
  }
}
