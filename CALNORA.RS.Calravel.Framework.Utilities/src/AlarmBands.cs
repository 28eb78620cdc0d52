using System;
using OpenNETCF;
using System.Collections.Generic;

namespace CALNORA.RS.Calravel.Framework.Utilities
{
    public class AlarmBands
    {
        #region Enumerations

        public enum State
        {
            eUNKNOWN = 0,
            ePERFECT = 1,
            eGOOD = 2,
            eWARN = 3,
            eBAD = 4
        };
        #endregion

        #region Fields
        private Dictionary<State, double> m_afAlarmRegions = new Dictionary<State, double>();
        private Dictionary<State, double> m_afFactor = new Dictionary<State, double>();
        private double m_fTarget;
        private double m_fTolerance;
        #endregion

        #region Construction/Destruction
        public AlarmBands(double fTarget, double fTolerance, double fGood, double fAlert, double fBad)
        {
            Init(fTarget, fTolerance, fGood, fAlert, fBad);
        }
        #endregion

        #region Properties
        public double Tolerance
        {
            get { return m_fTolerance; }
            set { m_fTolerance = value; CalcAlarmRegions(); }
        }

        public double Target
        {
            get { return m_fTarget; }
            set { m_fTarget = value; CalcAlarmRegions(); }
        }
        #endregion

        #region Methods
        public State GetAlarmState(double fValue)
        {
            State eReturn;
            if (Double.IsNaN(fValue))
            {
                eReturn = State.eUNKNOWN;
            }
            else
            {
                double fDifference = Math.Abs(fValue-this.Target);
                if (fDifference <= m_afAlarmRegions[State.eGOOD])
                { eReturn = State.ePERFECT; }
                else if (fDifference <= m_afAlarmRegions[State.eWARN])
                { eReturn = State.eGOOD; }
                else if (fDifference <= m_afAlarmRegions[State.eBAD])
                { eReturn = State.eWARN; }
                else
                { eReturn = State.eBAD; }
            }

            return eReturn;
        }

        private void SetAlarmLevel(State eRegion, double fRegionEdge)
        {
            m_afAlarmRegions[eRegion] = fRegionEdge;
        }

        private void SetAlarmFactor(State eRegion, double fFactor)
        {
            m_afFactor[eRegion] = fFactor;
            CalcAlarmRegions();

        }

        private double GetAlarmFactor(State eRegion)
        {
            double fReturn=0;
            try
            {
                fReturn = m_afFactor[eRegion];
            }
            catch (Exception ex)
            {
                Log.Instance().Err(ex, "Couldn't get alarm factor for {0}", eRegion);
            }

            return fReturn;
        }

        private void CalcAlarmRegions()
        {
            Enum[] aeStates = Enum2.GetValues(typeof(State));
            State eState;

            foreach(Enum eStateObject in aeStates)
            {
                eState = (State)eStateObject;
                SetAlarmLevel(eState, m_fTolerance * GetAlarmFactor(eState));
            }
        }

        private void Init(double fTarget, double fTolerance, double fGood, double fAlert, double fBad)
        {
            Enum[] aeStates = Enum2.GetValues(typeof(State));
            State eState;

            foreach(Enum eStateObject in aeStates)
            {
                eState = (State)eStateObject;
                m_afAlarmRegions.Add(eState, Double.MaxValue);
                m_afFactor.Add(eState, 0);
            }

            m_fTarget = fTarget;
            m_fTolerance = fTolerance;

            SetAlarmFactor(State.eGOOD, fGood);
            SetAlarmFactor(State.eWARN, fAlert);
            SetAlarmFactor(State.eBAD, fBad);

            CalcAlarmRegions();

        }
        #endregion
    }
}
