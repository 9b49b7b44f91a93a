/*
 * Turns raw current and voltage sample records from a measuring device into scaled,
 * offset-corrected, smoothed curves, then integrates them into a flux curve and its ratio to
 * current, and hands the results to multiplier and table builders. MesswerteAufbereiten does this
 * for one record and leaves its results in shared instance arrays and index fields.
 * MesswerteAufbereiten3Ph runs it twice, snapshotting that shared state into a Set3PhRitzForm
 * after the first run and resetting it before the second. Set3PhSpulenwerte then combines both
 * snapshots over their common index range, rescales them by polynomial factors, optionally applies
 * a frequency-dependent correction and passes three derived curves on. Language, message
 * destination and dialog settings live in Globals, set by the constructors and SetInternalValue.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

// ===================================================================
// -> GetInternalValue()
// -> SetInternalValue()
// -> MesswerteAufbereiten()
// -> MesswerteAufbereiten3Ph()
// -> GetVersion()
// ===================================================================

namespace DPG10Mea
{
	[OptionText()]
	public partial class Root3k
	{
		/// <summary>
		/// Full-scale current of the run; it picks the shunt range in MesswerteAufbereiten and is
		/// captured into Set3PhVerlust. ClearFuerMessung sets it to 0.
		/// </summary>
		public float sngMaxCurr;
		/// <summary>
		/// Voltage reference: the pulse is taken to start where three samples exceed 40% of it and
		/// to end at the first sample below 30%.
		/// </summary>
		public float sngMaxVolt;
		/// <summary>
		/// Divisors of the nominal shunt scale: for every device type sngShunt3 serves the lowest
		/// current range, sngShunt2 the middle one and sngShunt1 the highest.
		/// </summary>
		public float sngShunt1;
		public float sngShunt2;
		public float sngShunt3;
		/// <summary>
		/// Gains applied to every raw sample, together with the caller's factor and a division by
		/// 4096.
		/// </summary>
		public float sngGainI;
		public float sngGainU;
		/// <summary>
		/// Sample spacing; it is multiplied by 1E-09 wherever a time step is needed, so it is read
		/// as nanoseconds per sample.
		/// </summary>
		public long lngTimeFaktor;
		
		/// <summary>
		/// Index of the first sample where this and the next two voltage samples exceed 40% of
		/// sngMaxVolt; it is the origin of the flux integrals and of calc_BeginningOfScan's time.
		/// ClearFuerMessung leaves it unchanged.
		/// </summary>
		private int intAktiveWerteA;
		/// <summary>
		/// Ranges where the smoothed current (intIStart..intIEnde) and smoothed voltage
		/// (intUStart..intUEnde) are defined; MesswerteAufbereiten sets them.
		/// </summary>
		private int intIStart;
		private int intIEnde;
		private int intUStart;
		private int intUEnde;
		/// <summary>
		/// Smoothed, offset-corrected current per sample, with 4101 slots (indices 0..4100).
		/// </summary>
		private float[] sngIMittel;
		/// <summary>
		/// Inner range where the central current derivative has samples on both sides.
		/// </summary>
		private int intDynStart;
		private int intDynEnde;
		
		/// <summary>
		/// Multiplied by the current and subtracted from the voltage, both before integration and
		/// in the sngDeltaQ formula.
		/// </summary>
		public float sngWid;
		/// <summary>
		/// Per-sample results of MesswerteAufbereiten: sngDeltaQ, the voltage integral
		/// (sngDeltaFluss), the integral of voltage minus sngWid×current (sngFluss), and sngFluss
		/// divided by current (sngErregung).
		/// </summary>
		private float[] sngDeltaQ;
		private float[] sngDeltaFluss;
		private float[] sngFluss;
		private float[] sngErregung;
		/// <summary>
		/// Common index range of both three-phase records: the later of the two current starts and
		/// the earlier of the two current ends.
		/// </summary>
		private int intMinSchaltHI;
		private int intMinSchaltHU;

		/// <summary>
		/// Result tables of 1001 entries; of the multipliers beside them, ClearFuerMessung resets
		/// only lngIndMultiplikator and lngUdtMultiplikator.
		/// </summary>
		public float[] sngCurrFiltTab;
		public float[] sngCurrFiltTab_Amp;
		public float[] sngIndITab;
		public long lngIndMultiplikator;
		
		private float accuracy_I_AC;
		
		private float accuracy_U_AC;
		
		public float[] sngUdtTab;
		public float[] sngIndUTab;
		public float[] sngIndITab_Amp;
		public float[] sngIndUTab_Amp;
		public float[] sngUdtTab_Amp;
		public int lngUdtMultiplikator;
		
		/// <summary>
		/// Three-phase tables, cleared at the start of every MesswerteAufbereiten3Ph call.
		/// </summary>
		public float[] sngL3ph_1Tab;
		public float[] sngCurr_1Tab;
		public float[] sngL3ph_2Tab;
		public float[] sngCurr_2Tab;
		public float[] sngL3ph_3Tab;
		public float[] sngCurr_3Tab;
		
		public float[] sngPsiITab;
		public long lngPsiMultiplikator;
		
		public float[] sngCoITab;
		public long lngCoMultiplikator;
		
		public float[] sngBITab;
		public long lngBMultiplikator;
		
		private string sprache;
		
		/// <summary>
		/// Allocates the working arrays (4101 samples) and the tables (1001 entries), then sets the
		/// shared Globals fields that every instance sees. pMsgDest must convert to an integer, or
		/// Conversions.ToInteger throws. German texts are loaded whatever pSprache is, and any
		/// language other than a case-insensitive "deu" is stored as "eng".
		/// </summary>
		public Root3k(object pMsgDest, string pSprache, bool pUseModalDialogs)
		{
			sngIMittel = new float[4101];
			sngDeltaQ = new float[4101];
			sngDeltaFluss = new float[4101];
			sngFluss = new float[4101];
			sngErregung = new float[4101];
			
			sngCurrFiltTab = new float[1001];
			sngCurrFiltTab_Amp = new float[1001];
			sngIndITab = new float[1001];
			
			sngUdtTab = new float[1001];
			sngIndUTab = new float[1001];
			sngIndITab_Amp = new float[1001];
			sngIndUTab_Amp = new float[1001];
			sngUdtTab_Amp = new float[1001];
			
			sngL3ph_1Tab = new float[1001];
			sngCurr_1Tab = new float[1001];
			sngL3ph_2Tab = new float[1001];
			sngCurr_2Tab = new float[1001];
			sngL3ph_3Tab = new float[1001];
			sngCurr_3Tab = new float[1001];
			
			sngPsiITab = new float[1001];
			
			sngCoITab = new float[1001];
			
			sngBITab = new float[1001];
			
			Globals.m_MsgDest = Conversions.ToInteger(pMsgDest);
			
			Texts.LoadLanguage("deu");
			
			if (Operators.CompareString(pSprache, "deu", true) == 0)
				Globals.m_Sprache = pSprache;
			else
				Globals.m_Sprache = "eng";
			
			Globals.m_UseModalDialogs = pUseModalDialogs;
		}
		
		/// <summary>
		/// Makes the same allocations as the other constructor, but sets no message destination,
		/// English and non-modal dialogs.
		/// </summary>
		public Root3k()
		{
			sngIMittel = new float[4101];
			sngDeltaQ = new float[4101];
			sngDeltaFluss = new float[4101];
			sngFluss = new float[4101];
			sngErregung = new float[4101];
			
			sngCurrFiltTab = new float[1001];
			sngCurrFiltTab_Amp = new float[1001];
			sngIndITab = new float[1001];
			
			sngUdtTab = new float[1001];
			sngIndUTab = new float[1001];
			sngIndITab_Amp = new float[1001];
			sngIndUTab_Amp = new float[1001];
			sngUdtTab_Amp = new float[1001];
			
			sngL3ph_1Tab = new float[1001];
			sngCurr_1Tab = new float[1001];
			sngL3ph_2Tab = new float[1001];
			sngCurr_2Tab = new float[1001];
			sngL3ph_3Tab = new float[1001];
			sngCurr_3Tab = new float[1001];
			
			sngPsiITab = new float[1001];
			
			sngCoITab = new float[1001];
			
			sngBITab = new float[1001];
			
			Globals.m_MsgDest = Constants.NoMsgDest;
			Globals.m_Sprache = "eng";
			Globals.m_UseModalDialogs = false;
		}

		/// <summary>
		/// Before a new measurement, sets accuracies, index ranges, two multipliers, sngMaxVolt,
		/// sngMaxCurr, sngWid and the working and single-phase arrays to zero. The three-phase,
		/// Psi, Co and B tables, intAktiveWerteA and the shunt, gain and time settings keep their
		/// values.
		/// </summary>
		public void ClearFuerMessung()
		{
			accuracy_I_AC = 0;
			accuracy_U_AC = 0;
			
			intIStart = 0;
			intIEnde = 0;
			intUStart = 0;
			intUEnde = 0;
			intDynStart = 0;
			intDynEnde = 0;
			intMinSchaltHI = 0;
			intMinSchaltHU = 0;
			
			lngIndMultiplikator = 0;
			lngUdtMultiplikator = 0;
			sngMaxVolt = 0;
			sngMaxCurr = 0;
			sngWid = 0;
			
			Array.Clear(sngDeltaQ, 0, sngDeltaQ.GetLength(0));
			Array.Clear(sngDeltaFluss, 0, sngDeltaFluss.GetLength(0));
			Array.Clear(sngFluss, 0, sngFluss.GetLength(0));
			Array.Clear(sngErregung, 0, sngErregung.GetLength(0));
			Array.Clear(sngIMittel, 0, sngIMittel.GetLength(0));
			
			Array.Clear(sngCurrFiltTab, 0, sngCurrFiltTab.GetLength(0));
			Array.Clear(sngCurrFiltTab_Amp, 0, sngCurrFiltTab_Amp.GetLength(0));
			Array.Clear(sngIndITab, 0, sngIndITab.GetLength(0));
			Array.Clear(sngIndITab_Amp, 0, sngIndITab_Amp.GetLength(0));
			
			Array.Clear(sngIndUTab, 0, sngIndUTab.GetLength(0));
			Array.Clear(sngIndUTab_Amp, 0, sngIndUTab_Amp.GetLength(0));
			Array.Clear(sngUdtTab, 0, sngUdtTab.GetLength(0));
			Array.Clear(sngUdtTab_Amp, 0, sngUdtTab_Amp.GetLength(0));
		}
		
		// *******************************************************************************************

		public int MesswerteAufbereiten3Ph(int pAnzWerte, string pFirmware, float pSngCurrFaktor, float pSngVoltFaktor, float[] pSngCurrRoh_Messung1, float[] pSngCurrRoh_Messung2, float[] pSngVoltRoh_Messung1, float[] pSngVoltRoh_Messung2, ref int pDezimalstellen_1, ref int pDezimalstellen_2, ref int pDezimalstellen_3, float pStackfactor, float psngF0)
		{
			// Processes two raw records in sequence. Returns 0 on success, 1 if either record
			// fails MesswerteAufbereiten or the correction limits are exceeded, and 2 if a peak
			// ratio equals 1. The same local is passed to all seven decimal-place outputs of each
			// call, so those outputs are discarded here.
			int intMesswerte1 = 0;
			int intMesswerte2 = 0;
			double dblZeit;
			Set3PhRitzForm ritzform1;
			Set3PhRitzForm ritzform2;

			// Starts from empty three-phase tables, so entries outside the new range do not
			// survive from a previous call.
			Array.Clear(sngL3ph_1Tab, 0, sngL3ph_1Tab.GetLength(0));
			Array.Clear(sngL3ph_2Tab, 0, sngL3ph_2Tab.GetLength(0));
			Array.Clear(sngL3ph_3Tab, 0, sngL3ph_3Tab.GetLength(0));
			
			Array.Clear(sngCurr_1Tab, 0, sngCurr_1Tab.GetLength(0));
			Array.Clear(sngCurr_2Tab, 0, sngCurr_2Tab.GetLength(0));
			Array.Clear(sngCurr_3Tab, 0, sngCurr_3Tab.GetLength(0));

			// Captures sngMaxCurr, sngMaxVolt and psngF0 before processing; a psngF0 of 0 later
			// skips the frequency correction.
			Set3PhVerlust verlust = new Set3PhVerlust(sngMaxCurr, sngMaxVolt, psngF0);

			// First record: p3Ph is true, so the shunt is chosen through Device.GetStrom3Ph; zero
			// turns and zero core area are passed on to SetMetrologieMulti.
			if (MesswerteAufbereiten(true, pAnzWerte, pFirmware, pSngCurrFaktor, pSngVoltFaktor, 0, 0, pSngCurrRoh_Messung1, pSngVoltRoh_Messung1, ref intMesswerte1, ref intMesswerte1, ref intMesswerte1, ref intMesswerte1, ref intMesswerte1, ref intMesswerte1, ref intMesswerte1, 0, 0) == false)
				return 1;
			
			// The scan start is the first upward crossing, within the derivative range, of the
			// current value at intIEnde. It comes back in whole microseconds and is divided into
			// seconds. Example: 130 samples after intAktiveWerteA at lngTimeFaktor 20 is 2.6 µs,
			// truncated to 2, stored as 2E-06.
			dblZeit = calc_BeginningOfScan(sngIMittel[intIEnde]) / 1e+06;
			// The snapshot copies sngErregung, sngIMittel and sngFluss, so the clearing below and
			// the second run leave it intact. The current start and end become MesswertAnz and
			// MesswertAnz2, and intDynEnde becomes DynKorrNeu.
			ritzform1 = new Set3PhRitzForm(sngErregung, sngIMittel, (float) dblZeit, sngFluss, intIStart, intIEnde, intDynStart, intDynEnde);
			// Resets the shared state before the second record; sngDeltaFluss and sngFluss each
			// add onto their previous entry, so leftovers from the first record would shift the
			// second curve.
			intAktiveWerteA = 0;
			intIStart = 0;
			intIEnde = 0;
			intUStart = 0;
			intUEnde = 0;
			intDynStart = 0;
			intDynEnde = 0;
			Array.Clear(sngDeltaQ, 0, sngDeltaQ.GetLength(0));
			Array.Clear(sngIMittel, 0, sngIMittel.GetLength(0));
			Array.Clear(sngDeltaFluss, 0, sngDeltaFluss.GetLength(0));
			Array.Clear(sngFluss, 0, sngFluss.GetLength(0));
			Array.Clear(sngErregung, 0, sngErregung.GetLength(0));
			
			if (MesswerteAufbereiten(true, pAnzWerte, pFirmware, pSngCurrFaktor, pSngVoltFaktor, 0, 0, pSngCurrRoh_Messung2, pSngVoltRoh_Messung2, ref intMesswerte2, ref intMesswerte2, ref intMesswerte2, ref intMesswerte2, ref intMesswerte2, ref intMesswerte2, ref intMesswerte2, 0, 0) == false)
				return 1;
			
			dblZeit = calc_BeginningOfScan(sngIMittel[intIEnde]) / 1e+06;
			ritzform2 = new Set3PhRitzForm(sngErregung, sngIMittel, (float) dblZeit, sngFluss, intIStart, intIEnde, intDynStart, intDynEnde);

			// Example: current ranges 30..900 and 34..880 give intMinSchaltHI 34 and
			// intMinSchaltHU 880, the span that both records cover.
			if (ritzform1.MesswertAnz > ritzform2.MesswertAnz)
				intMinSchaltHI = ritzform1.MesswertAnz;
			else
				intMinSchaltHI = ritzform2.MesswertAnz;

			if (ritzform1.MesswertAnz2 > ritzform2.MesswertAnz2)
				intMinSchaltHU = ritzform2.MesswertAnz2;
			else
				intMinSchaltHU = ritzform1.MesswertAnz2;
			// Each snapshot's DynKorrNeu (its intDynEnde) goes on as pMax1 or pMax2.
			return Set3PhSpulenwerte(ritzform1, ritzform2, verlust, ritzform1.DynKorrNeu, ritzform2.DynKorrNeu, ref pDezimalstellen_1, ref pDezimalstellen_2, ref pDezimalstellen_3, pStackfactor);
		}

		/// <summary>
		/// For each record, finds the peak of ritzformTab1, measures how far that curve has fallen
		/// where the flux passes 1.5 times the flux at the peak, and turns that ratio into scale
		/// factors through fitted polynomials. The scaled curves are optionally corrected for
		/// psngF0, averaged, packed into three new snapshots and handed to Set3PhTabellen. Returns
		/// 0 on success, 1 when the correction limits are exceeded and 2 when a ratio is exactly 1.
		/// </summary>
		private int Set3PhSpulenwerte(Root3k.Set3PhRitzForm pRitzform1, Root3k.Set3PhRitzForm pRitzform2, Root3k.Set3PhVerlust pVerlust, int pMax1, int pMax2, ref int pDezimalstellen_I_diff, ref int pDezimalstellen_SUdt_diff, ref int pDezimalstellen_I_amp, float pStackfactor)
		{
			float single_0;
			int intMaxi = 0;
			int intIndex;
			float sngMaxGemessen1;
			float sngMaxGemessen2;
			float sngKorfI;
			float sngF1;
			float sngF2;
			float sngF3;
			float sngF4;
			float sngS1;
			float sngS2;
			float sngS3;
			float sngS4;
			Root3k.Set3PhRitzForm ritzform;
			Root3k.Set3PhRitzForm ritzform1;
			Root3k.Set3PhRitzForm ritzform2;

			float[] sngLa1 = new float[4101];
			float[] sngLb1 = new float[4101];
			float[] sngLa2 = new float[4101];
			float[] sngLb2 = new float[4101];
			float[] sngIa1 = new float[4101];
			float[] sngIb1 = new float[4101];
			float[] sngIa2 = new float[4101];
			float[] sngIb2 = new float[4101];
			float[] sngLa1K = new float[4101];
			float[] sngLb1K = new float[4101];
			float[] sngLa2K = new float[4101];
			float[] sngLb2K = new float[4101];
			float[] sngIa1K = new float[4101];
			float[] sngIb1K = new float[4101];
			float[] sngIa2K = new float[4101];
			float[] sngIb2K = new float[4101];
			float[] sngLMittelTab;
			float[] sngIMittelTab;

			// Aus den 3ph-Kurven die grosse Kurve rausfinden
			single_0 = 0;
			// Peak search; the strict > keeps the first index among equal maxima.
			for (int i = intMinSchaltHI; i <= intMinSchaltHU; i++)
			{
				if (pRitzform1.ritzformTab1[i] > single_0)
				{
					single_0 = pRitzform1.ritzformTab1[i];
					intMaxi = i;
				}
			}
			intIndex = intMaxi;

			int _Loop_To1 = checked(intMinSchaltHU - 1);
			// Finds the first i where FlussTab[i] ≤ 1.5·(flux at the peak) < FlussTab[i+1]; if no
			// step crosses, intIndex stays at the peak.
			for (int i = intMinSchaltHI; i <= _Loop_To1; i++)
			{
				if (pRitzform1.FlussTab[intMaxi] * 1.5 < pRitzform1.FlussTab[checked(i + 1)] & pRitzform1.FlussTab[intMaxi] * 1.5 >= pRitzform1.FlussTab[i])
				{
					intIndex = i;
					break;
				}
			}

			// Ratio of the curve at the crossing to its peak. Example: a peak of 0.8 and 0.4 at
			// the crossing give 0.5.
			sngMaxGemessen1 = pRitzform1.ritzformTab1[intIndex] / pRitzform1.ritzformTab1[intMaxi];
			// A ratio of exactly 1, which includes the case where no crossing was found, ends the
			// method with 2 before any scale factor is derived.
			if (sngMaxGemessen1 == 1f)
				return 2;

			// Sixth-order polynomials in the ratio give two scale factors. Example: a ratio of 0.5
			// gives sngF1 ≈ 1.97 and sngF2 ≈ 2.11.
			sngF1 = (float)(-108.23 * Math.Pow(sngMaxGemessen1, 6) + 455.07 * Math.Pow(sngMaxGemessen1, 5) - 789.55 * Math.Pow(sngMaxGemessen1, 4) + 723.83 * Math.Pow(sngMaxGemessen1, 3) - 370.37 * Math.Pow(sngMaxGemessen1, 2) + 100.66 * sngMaxGemessen1 - 9.4331);
			sngF2 = (float)(94.891 * Math.Pow(sngMaxGemessen1, 6) - 390.81 * Math.Pow(sngMaxGemessen1, 5) + 667.52 * Math.Pow(sngMaxGemessen1, 4) - 606.44 * Math.Pow(sngMaxGemessen1, 3) + 310.41 * Math.Pow(sngMaxGemessen1, 2) - 85.621 * sngMaxGemessen1 + 12.137);
			
			// With a stack factor other than 1, sngF2 becomes (sngF2/sngF1)^k·sngF1, where k =
			// (481.3·ratio − 167.5)^(stackfactor − 1). At ratio 0.5 the base is 73.15, so a stack
			// factor of 2 gives k = 73.15.
			if (pStackfactor != 1)
			{
				sngKorfI = (float)(Math.Pow(481.3 * sngMaxGemessen1 - 167.5, pStackfactor - 1f));
				sngF2 = (float)(Math.Pow((sngF2 / sngF1), sngKorfI) * sngF1);
			}
			// With the example factors, sngS1 ≈ 2.828/1.97 ≈ 1.44 and sngS2 ≈ 1.34.
			sngS1 = (float)(2.828 / sngF1);
			sngS2 = (float)(2.828 / sngF2);

			// Repeats the peak, crossing and polynomial steps for the second record, over the same
			// index range and loop bound.
			single_0 = 0;
			for (int i = intMinSchaltHI; i <= intMinSchaltHU; i++)
			{
				if (pRitzform2.ritzformTab1[i] > single_0)
				{
					single_0 = pRitzform2.ritzformTab1[i];
					intMaxi = i;
				}
			}
			intIndex = intMaxi;
			for (int i = intMinSchaltHI; i <= _Loop_To1; i++)
			{
				if (pRitzform2.FlussTab[intMaxi] * 1.5 < pRitzform2.FlussTab[checked(i + 1)] & pRitzform2.FlussTab[intMaxi] * 1.5 >= pRitzform2.FlussTab[i])
				{
					intIndex = i;
					break;
				}
			}

			sngMaxGemessen2 = pRitzform2.ritzformTab1[intIndex] / pRitzform2.ritzformTab1[intMaxi];
			if (sngMaxGemessen2 == 1f)
				return 2;
			
			sngF3 = (float)(-108.23 * Math.Pow(sngMaxGemessen2, 6) + 455.07 * Math.Pow(sngMaxGemessen2, 5) - 789.55 * Math.Pow(sngMaxGemessen2, 4) + 723.83 * Math.Pow(sngMaxGemessen2, 3) - 370.37 * Math.Pow(sngMaxGemessen2, 2) + 100.66 * sngMaxGemessen2 - 9.4331);
			sngF4 = (float)(94.891 * Math.Pow(sngMaxGemessen2, 6) - 390.81 * Math.Pow(sngMaxGemessen2, 5) + 667.52 * Math.Pow(sngMaxGemessen2, 4) - 606.44 * Math.Pow(sngMaxGemessen2, 3) + 310.41 * Math.Pow(sngMaxGemessen2, 2) - 85.621 * sngMaxGemessen2 + 12.137);
			// Überhöheung:
			if (pStackfactor != 1)
			{
				sngKorfI = (float)(Math.Pow(481.3 * sngMaxGemessen2 - 167.5, pStackfactor - 1f));
				sngF4 = (float)(Math.Pow((sngF4 / sngF3), sngKorfI) * sngF3);
			}
			sngS3 = (float)(2.828 / sngF3);
			sngS4 = (float)(2.828 / sngF4);

			// Scales both curves of each record. La1 and Lb1 divide record 1 by sngF2 and sngF1,
			// and La2 and Lb2 divide record 2 by sngF3 and sngF4. The second curves are divided by
			// the S factors in the same order.
			for (int i = intMinSchaltHI; i <= intMinSchaltHU; i++)
			{
				sngLa1[i] = pRitzform1.ritzformTab1[i] / sngF2;
				sngLb1[i] = pRitzform1.ritzformTab1[i] / sngF1;
				sngLa2[i] = pRitzform2.ritzformTab1[i] / sngF3;
				sngLb2[i] = pRitzform2.ritzformTab1[i] / sngF4;
				sngIa1[i] = pRitzform1.ritzformTab2[i] / sngS2;
				sngIb1[i] = pRitzform1.ritzformTab2[i] / sngS1;
				sngIa2[i] = pRitzform2.ritzformTab2[i] / sngS3;
				sngIb2[i] = pRitzform2.ritzformTab2[i] / sngS4;
			}
			// The correction runs only for a non-zero psngF0; otherwise the scaled arrays are used
			// unchanged.
			if (pVerlust.psngF0 != 0f)
			{
				float single_0a = 0;
				float single_1 = 0;
				float single_2 = 0;
				float single_3 = 0;

				// Peaks of the four scaled curves, used to normalise each sample in the correction
				// formula below.
				for (int i = intMinSchaltHI; i <= intMinSchaltHU; i++)
				{
					if (sngLa1[i] > single_0a)
						single_0a = sngLa1[i];
					if (sngLb1[i] > single_1)
						single_1 = sngLb1[i];
					if (sngLa2[i] > single_2)
						single_2 = sngLa2[i];
					if (sngLb2[i] > single_3)
						single_3 = sngLb2[i];
				}

				float sngUnbelch;
				float sngMax2I;
				float sngK;
				float sngDynUnkorrI;
				float sngLoopDynKorrI2;
				float sngLoopDynKorrI1;
				
				// sngUnbelch is the reciprocal of the two snapshot times added together. The K and
				// current factors are linear in its integer part (Conversion.Int floors). Example:
				// times summing to 0.25 s give sngUnbelch 4, sngK 0.804 and sngMax2I 1.092. A
				// psngF0 of 3 gives sngDynUnkorrI 0.948, and a ratio of 0.5 gives a loop factor of
				// 1.
				sngUnbelch = 1f / (pRitzform1.Zeit + pRitzform2.Zeit);
				sngK = (float)(1.38 - 0.144 * Conversion.Int(sngUnbelch));
				sngDynUnkorrI = (float)(1.38 - 0.144 * Conversion.Int(pVerlust.psngF0));
				sngLoopDynKorrI1 = (3f * sngMaxGemessen1 - 1f) / (1f - sngMaxGemessen1);
				sngLoopDynKorrI2 = (3f * sngMaxGemessen2 - 1f) / (1f - sngMaxGemessen2);
				sngMax2I = (float)(1.38 - 0.072 * Conversion.Int(sngUnbelch));
				// Returns 1 when sngUnbelch reaches 13000 or either ratio is 1 or more.
				if (sngUnbelch >= 13000 | sngMaxGemessen1 >= 1 | sngMaxGemessen2 >= 1)
					return 1;
				
				for (int i = intMinSchaltHI; i <= intMinSchaltHU; i++)
				{
					// Each L sample is multiplied by (D/K)(1 + cK)/(1 + c(K + L/Lmax·(D − K))),
					// with D = sngDynUnkorrI and c the loop factor. Near zero the multiplier tends
					// to D/K; at the peak it is (D/K)(1 + cK)/(1 + cD). With D 0.948, K 0.804 and
					// c 1, that is about 1.179 near zero and 1.092 at the peak.
					sngLa1K[i] = sngLa1[i] * (sngDynUnkorrI / sngK) * (1 + sngLoopDynKorrI1 * sngK) / (1 + sngLoopDynKorrI1 * (sngK + sngLa1[i] / single_0a * (sngDynUnkorrI - sngK)));
					sngLb1K[i] = sngLb1[i] * (sngDynUnkorrI / sngK) * (1 + sngLoopDynKorrI1 * sngK) / (1 + sngLoopDynKorrI1 * (sngK + sngLb1[i] / single_1 * (sngDynUnkorrI - sngK)));
					sngLa2K[i] = sngLa2[i] * (sngDynUnkorrI / sngK) * (1 + sngLoopDynKorrI2 * sngK) / (1 + sngLoopDynKorrI2 * (sngK + sngLa2[i] / single_2 * (sngDynUnkorrI - sngK)));
					sngLb2K[i] = sngLb2[i] * (sngDynUnkorrI / sngK) * (1 + sngLoopDynKorrI2 * sngK) / (1 + sngLoopDynKorrI2 * (sngK + sngLb2[i] / single_3 * (sngDynUnkorrI - sngK)));
					// The second curves are scaled by sngMax2I alone.
					sngIa1K[i] = sngIa1[i] * sngMax2I;
					sngIb1K[i] = sngIb1[i] * sngMax2I;
					sngIa2K[i] = sngIa2[i] * sngMax2I;
					sngIb2K[i] = sngIb2[i] * sngMax2I;
				}
			}
			else
			{
				// Without the correction, the K arrays refer to the uncorrected arrays. Nothing
				// below writes to them, and the snapshots copy them.
				sngLa1K = sngLa1;
				sngLb1K = sngLb1;
				sngLa2K = sngLa2;
				sngLb2K = sngLb2;
				sngIa1K = sngIa1;
				sngIb1K = sngIb1;
				sngIa2K = sngIa2;
				sngIb2K = sngIb2;
			}

			// Average of record 1's Lb curve and record 2's La curve, and of the matching current
			// curves, over indexes 1..4100; index 0 stays 0.
			sngIMittelTab = new float[4101];
			sngLMittelTab = new float[4101];
			int _Loop_To2 = sngLb1K.GetUpperBound(0);
			for (int i = 1; i <= _Loop_To2; i++)
			{
				sngLMittelTab[i] = (sngLb1K[i] + sngLa2K[i]) / 2f;
				sngIMittelTab[i] = (sngIb1K[i] + sngIa2K[i]) / 2f;
			}

			// Builds three snapshots: record 1's a-curves, the average and record 2's b-curves,
			// each over the common range with EchterMesswertMin 0. The average takes record 2's
			// time and flux. Set3PhTabellen receives them in the order record 1, average, record
			// 2.
			ritzform1 = new Root3k.Set3PhRitzForm(sngLa1K, sngIa1K, pRitzform1.Zeit, pRitzform1.FlussTab, intMinSchaltHI, intMinSchaltHU, 0, pMax1);
			ritzform2 = new Root3k.Set3PhRitzForm(sngLb2K, sngIb2K, pRitzform2.Zeit, pRitzform2.FlussTab, intMinSchaltHI, intMinSchaltHU, 0, pMax2);
			ritzform = new Root3k.Set3PhRitzForm(sngLMittelTab, sngIMittelTab, pRitzform2.Zeit, pRitzform2.FlussTab, intMinSchaltHI, intMinSchaltHU, 0, pMax2);
			Set3PhTabellen(ritzform1, ritzform, ritzform2, pVerlust, ref pDezimalstellen_I_diff, ref pDezimalstellen_SUdt_diff, ref pDezimalstellen_I_amp);
			return 0;
		}

		// *******************************************************************************************

		public bool MesswerteAufbereiten(bool p3Ph, int pAnzWerte, string pFirmware, float pSngCurrFaktor, float pSngVoltFaktor, int pIntBlockZahl, int pIntBlocklaenge, float[] pSngCurrRoh, float[] pSngVoltRoh, ref int pDezimalstellen_I_diff, ref int pDezimalstellen_SUdt_diff, ref int pDezimalstellen_I_amp, ref int pDezimalstellen_SUdt_amp, ref int pDezimalStellen_I_FuerPsi, ref int pDezimalStellen_I_FuerCo, ref int pDezimalstellen_I_FuerB, int pWindungszahl, float pKernquerschnittfläche)
		{
			// Processes one raw record and returns true on success. The steps run in this order:
			// pick the shunt scale, scale the samples, find the pulse start and end, remove the
			// pre-pulse offset, smooth current and voltage, differentiate the current, check the
			// current level and the resistive share, integrate the flux, then set multipliers.
			// Results stay in the shared arrays and index fields for callers to read. On failure,
			// a message or exception text is set through Globals, and fields written before that
			// point keep their new values.
			bool result = false;
			float sngUeffGemittelt = 0;
			float sngShuntWert = 0;
			float sngUeff = 0;
			int intPaintBegin = 0;
			int intPaintEnd = 0;
			int intAktiveWerte;
			int intAnzahlM;
			int intUsgn;
			int intIsgn;
			int intStart;
			int intEnde;
			float sngMaxGemessen;
			float[] sngDIdt;
			float[] sngSchr;

			// Scaled samples and the 5-point voltage average, all sized 4101 whatever pAnzWerte
			// is.
			float[] sngI = new float[4101];
			float[] sngU = new float[4101];

			sngSchr = new float[4101];
			sngDIdt = new float[4101];
			
			intAnzahlM = pAnzWerte;
			
			// An empty firmware name, or the one name listed here, is refused with an exception
			// text before any processing.
			if (Operators.CompareString(pFirmware, "", true) == 0 | Operators.CompareString(pFirmware, "AAANBI01.MLF", true) == 0)
			{
				Globals.SetHMException(Texts.GetString(TextKeys.Regelwerk.StStringFirmware));
				return false;
			}

			// Chooses the shunt scale from the device type and full-scale current; the later test
			// wins, so the largest exceeded step applies. Example: Bereich100A, single phase,
			// sngMaxCurr 50 is above 10 but not above 100, giving 0.03/sngShunt2. A type not
			// listed leaves the scale at 0, so every current sample becomes 0.
			switch (Device.GetGeraetetyp(pFirmware))
			{
				case Device.Geraetetyp.Bereich10A:
					sngShuntWert = 3 / sngShunt3;
					if (p3Ph)
					{
						if (Device.GetStrom3Ph(sngMaxCurr) > 1)
							sngShuntWert = 0.3F / sngShunt2;
						if (Device.GetStrom3Ph(sngMaxCurr) > 10)
							sngShuntWert = 0.03F / sngShunt1;
					}
					else
					{
						if (sngMaxCurr > 1)
							sngShuntWert = 0.3F / sngShunt2;
						if (sngMaxCurr > 10)
							sngShuntWert = 0.03F / sngShunt1;
					}
					break;

				case Device.Geraetetyp.Bereich100A:
				case Device.Geraetetyp.Bereich100A_B:
					sngShuntWert = 0.3F / sngShunt3;
					if (p3Ph)
					{
						if (Device.GetStrom3Ph(sngMaxCurr) > 10)
							sngShuntWert = 0.03F / sngShunt2;
						if (Device.GetStrom3Ph(sngMaxCurr) > 100)
							sngShuntWert = 0.003F / sngShunt1;
					}
					else
					{
						if (sngMaxCurr > 10)
							sngShuntWert = 0.03F / sngShunt2;
						if (sngMaxCurr > 100)
							sngShuntWert = 0.003F / sngShunt1;
					}
					break;
					
				case Device.Geraetetyp.Bereich300A:
					sngShuntWert = 0.1F / sngShunt3;
					if (p3Ph)
					{
						if (Device.GetStrom3Ph(sngMaxCurr) > 30)
							sngShuntWert = 0.01F / sngShunt2;
						if (Device.GetStrom3Ph(sngMaxCurr) > 300)
							sngShuntWert = 0.001F / sngShunt1;
					}
					else
					{
						if (sngMaxCurr > 30)
							sngShuntWert = 0.01F / sngShunt2;
						if (sngMaxCurr > 300)
							sngShuntWert = 0.001F / sngShunt1;
					}
					break;
				
				case Device.Geraetetyp.Bereich400A:
					sngShuntWert = 0.075F / sngShunt3;
					if (p3Ph)
					{
						if (Device.GetStrom3Ph(sngMaxCurr) > 40)
							sngShuntWert = 0.0075F / sngShunt2;
						if (Device.GetStrom3Ph(sngMaxCurr) > 400)
							sngShuntWert = 0.00075F / sngShunt1;
					}
					else
					{
						if (sngMaxCurr > 40)
							sngShuntWert = 0.0075F / sngShunt2;
						if (sngMaxCurr > 400)
							sngShuntWert = 0.00075F / sngShunt1;
					}
					break;
			}

			// Converts raw counts to values: count × gain × caller factor (× shunt scale for
			// current) / 4096. Example: 2048 voltage counts with gain 1 and factor 10 give 5.
			var loopTo4 = checked(intAnzahlM - 1);
			for (int i = 0; i <= loopTo4; i++)
			{
				sngI[i] = pSngCurrRoh[i] * sngGainI * pSngCurrFaktor * sngShuntWert / 4096f;
				sngU[i] = pSngVoltRoh[i] * sngGainU * pSngVoltFaktor / 4096f;
			}
			
			var loopTo5 = checked(intAnzahlM - 1);
			// Pulse start: the first i from 10 where this and the next two voltage samples exceed
			// 40% of sngMaxVolt. intPaintBegin then lies Fix(160/lngTimeFaktor) samples later; at
			// lngTimeFaktor 20 that is 8 samples.
			for (int i = 10; i <= loopTo5; i++)
			{
				if (checked(sngU[i] > sngMaxVolt * 0.4f & sngU[i + 1] > sngMaxVolt * 0.4f & sngU[i + 2] > sngMaxVolt * 0.4f))
				{
					intPaintBegin = checked((int) Conversion.Fix(i + 160d / lngTimeFaktor));

					intAktiveWerteA = i;
					result = true;
					break;
				}
			}

			// If no start is found, the zero-current error is reported.
			if (result == false)
			{
				MesswerteAufbereitenFehler_Schleife0A();
				return false;
			}

			var loopTo6 = intAnzahlM;
			// Pulse end: the sample before the first voltage below 30% of sngMaxVolt, searched
			// from intPaintBegin + 10. A voltage back above 25% four samples later only shows a
			// warning. If the voltage never drops below 30%, the end is 4096.
			for (int i = checked(intPaintBegin + 10); i <= loopTo6; i++)
			{
				if (sngU[i] < sngMaxVolt * 0.3f)
				{
					intPaintEnd = checked(i - 1);
					if (sngU[checked(i + 4)] > sngMaxVolt * 0.25f)
					{
						Globals.MsgBox(Texts.GetString(TextKeys.Msg.StString8), Texts.GetString(TextKeys.Msg.StString11), MsgBoxStyle.OkOnly);
					}
					break;
				}
				intPaintEnd = 4096;
			}
			var loopTo7 = intPaintEnd;
			// Pulls the end back to the first raw current count at or above 4094 inside the
			// window.
			for (int i = intPaintBegin; i <= loopTo7; i++)
			{
				if (pSngCurrRoh[i] >= 4094f)
				{
					intPaintEnd = i;
					break;
				}
			}
			intAktiveWerte = checked(intPaintEnd - intPaintBegin);
			// Fewer than 150 samples between start and end abort with a message.
			if (intAktiveWerte < 150)
			{
				Globals.MsgBox(Texts.GetString(TextKeys.Msg.StString25), Texts.GetString(TextKeys.Msg.StString12), MsgBoxStyle.Exclamation);
				return false;
			}
			// The offset is the mean of samples 10..intPaintBegin − 11, which is intPaintBegin −
			// 20 samples. The record is refused if the current offset exceeds 1/20 of
			// pSngCurrFaktor or the voltage offset exceeds 1/20 of pSngVoltFaktor. Example:
			// intPaintBegin 100 averages the 80 samples 10..89.
			var loopTo8 = checked(intPaintBegin - 11);
			for (int i = 10; i <= loopTo8; i++)
			{
				sngUeffGemittelt = sngUeffGemittelt + sngI[i];
				sngUeff = sngUeff + sngU[i];
			}
			sngUeffGemittelt = sngUeffGemittelt / checked(intPaintBegin - 20);
			sngUeff = sngUeff / checked(intPaintBegin - 20);
			if (sngUeffGemittelt > pSngCurrFaktor / 20f | sngUeff > pSngVoltFaktor / 20f)
			{
				Globals.SetHMException(Texts.GetString(TextKeys.Regelwerk.StString135));
				return false;
			}

			// Removes both offsets from every sample of the record.
			var loopTo9 = checked(intAnzahlM - 1);
			for (int i = 0; i <= loopTo9; i++)
			{
				sngI[i] = sngI[i] - sngUeffGemittelt;
				sngU[i] = sngU[i] - sngUeff;
			}
			// Window widths: 5 for voltage and 2·Fix(n/50) + 1 for current, with n the active
			// sample count. Both are odd, so each average is centred. Example: n = 500 gives 21,
			// so intIStart = intPaintBegin + 10 and intIEnde = intPaintEnd − 10, while the voltage
			// range is trimmed by 2 at each end.
			intUsgn = 5;
			intIsgn = checked((int) Conversion.Fix(intAktiveWerte / 50d));
			intIsgn = checked(intIsgn * 2 + 1);
			intIStart = checked((int) Conversion.Fix(intPaintBegin + checked(intIsgn - 1) / 2d));
			intIEnde = checked((int) Conversion.Fix(intPaintEnd - checked(intIsgn - 1) / 2d));
			intUStart = checked((int) Conversion.Fix(intPaintBegin + checked(intUsgn - 1) / 2d));
			intUEnde = checked((int) Conversion.Fix(intPaintEnd - checked(intUsgn - 1) / 2d));
			
			// Centred moving average over offsets −(w−1)/2..(w−1)/2, divided by the width w.
			for (int i = intIStart; i <= intIEnde; i++)
			{
				sngIMittel[i] = 0;
				int intVon = checked((int) Conversion.Fix(checked(0 - intIsgn + 1) / 2d));
				int intBis = checked((int) Conversion.Fix(checked(intIsgn - 1) / 2d));
				for (int j = intVon; j <= intBis; j++)
					sngIMittel[i] = sngIMittel[i] + sngI[checked(i + j)];
				sngIMittel[i] = sngIMittel[i] / intIsgn;
			}
			
			for (int i = intUStart; i <= intUEnde; i++)
			{
				sngSchr[i] = 0;
				int intVon = checked((int) Conversion.Fix((0 - intUsgn + 1) / 2d));
				int intBis = checked((int) Conversion.Fix(checked(intUsgn - 1) / 2d));
				for (int j = intVon; j <= intBis; j++)
					sngSchr[i] = sngSchr[i] + sngU[checked(i + j)];
				sngSchr[i] = sngSchr[i] / intUsgn;
			}
			
			// Everything outside each filtered range is zeroed, so the crossing search and the
			// maxima see no stale values.
			var loopTo14 = checked(intIStart - 1);
			for (int i = 0; i <= loopTo14; i++)
			{
				sngIMittel[i] = 0;
				if (i < intUStart) sngSchr[i] = 0;
			}
			for (int i = checked(intIEnde + 1); i <= 4100; i++)
			{
				sngIMittel[i] = 0;
				if (i > intUEnde) sngSchr[i] = 0;
			}
			// Derivative half-span h = Fix(n/50); the derivative range is the current range shrunk
			// by h at each end. Example: n = 500 gives h = 10.
			intStart = 25;
			intEnde = checked((int) Conversion.Fix(intAktiveWerte / (double) (2 * intStart)));
			intDynStart = checked(intIStart + intEnde);
			intDynEnde = checked(intIEnde - intEnde);
			
			// Central difference over ±h samples, divided by 2h sample steps in seconds.
			for (int i = intDynStart; i <= intDynEnde; i++)
			{
				sngDIdt[i] = checked((sngIMittel[i + intEnde] - sngIMittel[i - intEnde]) / (2 * intEnde * this.lngTimeFaktor * 1E-09f));
			}
			sngMaxGemessen = 0;
			
			// The peak smoothed current in the derivative range must reach 1/5 of pSngCurrFaktor.
			// Below 1/50 gives the zero-current error; between 1/50 and 1/5 gives the other level
			// error. Example: factor 10 needs a peak of at least 2, and 0.15 counts as zero.
			for (int i = intDynStart; i <= intDynEnde; i++)
			{
				if (sngIMittel[i] > sngMaxGemessen)
				{
					sngMaxGemessen = sngIMittel[i];
				}
			}
			if (sngMaxGemessen < pSngCurrFaktor / 50f)
			{
				MesswerteAufbereitenFehler_Schleife0A();
				return false;
			}
			else if (sngMaxGemessen < pSngCurrFaktor / 5f)
			{
				MesswerteAufbereitenFehler_Schleife5Percent();
				return false;
			}
			
			// sngDeltaQ is the voltage minus sngWid×current, divided by dI/dt. The loop aborts
			// with a message as soon as sngWid×current exceeds half the voltage on three
			// consecutive samples.
			for (int i = intDynStart; i <= intDynEnde; i++)
			{
				sngDeltaQ[i] = (sngSchr[i] - sngWid * sngIMittel[i]) / sngDIdt[i];
				if (checked(sngWid * sngIMittel[i - 2] > 0.5f * sngSchr[i - 2] & sngWid * sngIMittel[i - 1] > 0.5f * sngSchr[i - 1]) & sngWid * sngIMittel[i] > 0.5f * sngSchr[i])
				{
					MsgBoxResult messageBoxResult = Globals.MsgBox(Texts.GetString(TextKeys.Msg.StString47), Texts.GetString(TextKeys.Msg.StString12), MsgBoxStyle.Exclamation);
					return false;
				}
			}
			
			// The voltage integral starts at intAktiveWerteA, using raw voltage until the smoothed
			// range begins and the 5-point average after that. Each entry builds on the one
			// before, starting from slot intAktiveWerteA − 1.
			var loopTo20 = checked(intUStart - 1);
			for (int i = intAktiveWerteA; i <= loopTo20; i++)
			{
				sngDeltaFluss[i] = sngDeltaFluss[checked(i - 1)] + sngU[i] * this.lngTimeFaktor * 1E-09f;
			}
			
			for (int i = intUStart; i <= intUEnde; i++)
			{
				sngDeltaFluss[i] = sngDeltaFluss[checked(i - 1)] + sngSchr[i] * this.lngTimeFaktor * 1E-09f;
			}
			
			// sngFluss integrates voltage minus sngWid×current in the same way, switching to
			// smoothed values at intIStart; entries past intIEnde are not written.
			var loopTo22 = checked(intIStart - 1);
			for (int i = intAktiveWerteA; i <= loopTo22; i++)
			{
				sngFluss[i] = sngFluss[checked(i - 1)] + (sngU[i] - sngWid * sngI[i]) * this.lngTimeFaktor * 1E-09f;
			}
			
			for (int i = intIStart; i <= intIEnde; i++)
			{
				sngFluss[i] = sngFluss[checked(i - 1)] + (sngSchr[i] - sngWid * sngIMittel[i]) * this.lngTimeFaktor * 1E-09f;
			}
			
			// Flux per unit current over the smoothed current range.
			for (int i = intIStart; i <= intIEnde; i++)
			{
				sngErregung[i] = sngFluss[i] / sngIMittel[i];
			}
			
			// The decimal-place outputs are filled only on this success path.
			SetIndMulti(ref pDezimalstellen_I_diff);
			SetIndMultiSUdt(ref pDezimalstellen_SUdt_diff);
			SetIndMulti_Amp(ref pDezimalstellen_I_amp);
			SetIndMulti_Amp_SUdt(ref pDezimalstellen_SUdt_amp);
			
			SetMetrologieMulti(ref pDezimalStellen_I_FuerPsi, ref pDezimalStellen_I_FuerCo, ref pDezimalstellen_I_FuerB, pWindungszahl, pKernquerschnittfläche);
			
			return true;
		}

		/// <summary>
		/// Picks an accuracy step and a number of decimal places from a firmware name and a
		/// current, using a ladder where each exceeded threshold overrides the one before. Example
		/// for "V03": 7 exceeds 5 but not 10, giving 0.1 and 1 decimal place. The
		/// "V05DPG3KX15"/"V06DPG3KX15" branch fills accuracy_U_AC instead and returns a factor of
		/// 1000000, 1000 or 1; the other branches return 0. An unknown name only shows a message
		/// and leaves pDezimalstellen_I_diff unchanged.
		/// </summary>
		private long SetIndMulti(string pMetrologieFirmware, float sngmaxCurrent, ref int pDezimalstellen_I_diff)
		{
			long functionReturnValue = 0;
			int intDezimalstellen;
			long lngFaktor;
			if (Operators.CompareString(pMetrologieFirmware, "V03", true) == 0 || Operators.CompareString(pMetrologieFirmware, "V04MANCHOUR", true) == 0)
            {
				accuracy_I_AC = 0.001F;
				intDezimalstellen = 3;
				if (sngmaxCurrent > 0.1f)
				{
					this.accuracy_I_AC = 0.002F;
					intDezimalstellen = 3;
				}
				if (sngmaxCurrent > 0.2f)
				{
					this.accuracy_I_AC = 0.005F;
					intDezimalstellen = 3;
                }
				if (sngmaxCurrent > 0.5f)
				{
					this.accuracy_I_AC = 0.01F;
					intDezimalstellen = 2;
				}
				if (sngmaxCurrent > 1)
				{
					this.accuracy_I_AC = 0.02F;
					intDezimalstellen = 2;
                }
				if (sngmaxCurrent > 2)
				{
					this.accuracy_I_AC = 0.05F;
					intDezimalstellen = 2;
				}
				if (sngmaxCurrent > 5)
				{
					this.accuracy_I_AC = 0.1F;
					intDezimalstellen = 1;
                }
				if (sngmaxCurrent > 10)
				{
					this.accuracy_I_AC = 0.2F;
					intDezimalstellen = 1;
				}
				if (sngmaxCurrent > 20)
				{
					this.accuracy_I_AC = 0.5F;
					intDezimalstellen = 1;
                }
				if (sngmaxCurrent > 50)
				{
					this.accuracy_I_AC = 1;
					intDezimalstellen = 0;
				}
                if (sngmaxCurrent > 100)
                {
					this.accuracy_I_AC = 2;
					intDezimalstellen = 0;
                }
                if (sngmaxCurrent > 200)
				{
					this.accuracy_I_AC = 5;
					intDezimalstellen = 0;
				}
				if (sngmaxCurrent > 500)
				{
					this.accuracy_I_AC = 10;
					intDezimalstellen = 0;
				}
				if (sngmaxCurrent > 1000)
				{
					this.accuracy_I_AC = 20;
					intDezimalstellen = 0;
				}
				if (sngmaxCurrent > 2000)
				{
					this.accuracy_I_AC = 50;
					intDezimalstellen = 0;
				}
				if (sngmaxCurrent > 5000)
				{
					this.accuracy_I_AC = 100;
					intDezimalstellen = 0;
				}
				pDezimalstellen_I_diff = intDezimalstellen;
			}
			else
			{
				// Example: 0.003 exceeds 0.002 but not 0.005, giving 0.00005, 2 decimal places and
				// factor 1000.
				if (Operators.CompareString(pMetrologieFirmware, "V05DPG3KX15", true) == 0 || Operators.CompareString(pMetrologieFirmware, "V06DPG3KX15", true) == 0)
				{
					accuracy_U_AC = 0.0000001F;
					intDezimalstellen = 1;
					lngFaktor = 1000000L;
					if (sngmaxCurrent > 0.00001f)
					{
						this.accuracy_U_AC = 0.0000002F;
						intDezimalstellen = 1;
						lngFaktor = 1000000L;
					}
					if (sngmaxCurrent > 0.00002f)
					{
						this.accuracy_U_AC = 0.0000005F;
						intDezimalstellen = 1;
						lngFaktor = 1000000L;
					}
					if (sngmaxCurrent > 0.00005f)
					{
						this.accuracy_U_AC = 0.000001F;
						intDezimalstellen = 0;
						lngFaktor = 1000000L;
					}
					if (sngmaxCurrent > 0.0001f)
					{
						this.accuracy_U_AC = 0.000002F;
						intDezimalstellen = 0;
						lngFaktor = 1000000L;
					}
					if (sngmaxCurrent > 0.0002f)
					{
						this.accuracy_U_AC = 0.000005F;
						intDezimalstellen = 0;
						lngFaktor = 1000000L;
					}
					if (sngmaxCurrent > 0.0005f)
					{
						this.accuracy_U_AC = 0.00001F;
						intDezimalstellen = 0;
						lngFaktor = 1000000L;
					}
					if (sngmaxCurrent > 0.001f)
					{
						this.accuracy_U_AC = 0.00002F;
						intDezimalstellen = 2;
						lngFaktor = 1000;
					}
					if (sngmaxCurrent > 0.002f)
					{
						this.accuracy_U_AC = 0.00005F;
						intDezimalstellen = 2;
						lngFaktor = 1000;
					}
					if (sngmaxCurrent > 0.005f)
					{
						this.accuracy_U_AC = 0.0001F;
						intDezimalstellen = 1;
						lngFaktor = 1000;
					}
					if (sngmaxCurrent > 0.01f)
					{
						this.accuracy_U_AC = 0.0002F;
						intDezimalstellen = 1;
						lngFaktor = 1000;
					}
					if (sngmaxCurrent > 0.02f)
					{
						this.accuracy_U_AC = 0.0005F;
						intDezimalstellen = 1;
						lngFaktor = 1000;
					}
					if (sngmaxCurrent > 0.05f)
					{
						this.accuracy_U_AC = 0.001F;
						intDezimalstellen = 0;
						lngFaktor = 1000;
					}
					if (sngmaxCurrent > 0.1f)
					{
						this.accuracy_U_AC = 0.002F;
						intDezimalstellen = 0;
						lngFaktor = 1000;
					}
					if (sngmaxCurrent > 0.2f)
					{
						this.accuracy_U_AC = 0.005F;
						intDezimalstellen = 0;
						lngFaktor = 1000;
					}
					if (sngmaxCurrent > 0.5f)
					{
						this.accuracy_U_AC = 0.01F;
						intDezimalstellen = 0;
						lngFaktor = 1000;
					}
					if (sngmaxCurrent > 1)
					{
						this.accuracy_U_AC = 0.02F;
						intDezimalstellen = 2;
						lngFaktor = 1;
					}
					if (sngmaxCurrent > 2)
					{
						this.accuracy_U_AC = 0.05F;
						intDezimalstellen = 2;
						lngFaktor = 1;
					}
					if (sngmaxCurrent > 5)
					{
						this.accuracy_U_AC = 0.1F;
						intDezimalstellen = 1;
						lngFaktor = 1;
					}
					if (sngmaxCurrent > 10)
					{
						this.accuracy_U_AC = 0.2F;
						intDezimalstellen = 1;
						lngFaktor = 1;
					}
					if (sngmaxCurrent > 20)
					{
						this.accuracy_U_AC = 0.5F;
						intDezimalstellen = 1;
						lngFaktor = 1;
					}
					if (sngmaxCurrent > 50)
					{
						this.accuracy_U_AC = 1;
						intDezimalstellen = 0;
						lngFaktor = 1;
					}
					pDezimalstellen_I_diff = intDezimalstellen;
					return lngFaktor;
				}
                else
                {
					// Same ladder and results as the V03 branch.
					if (Operators.CompareString(pMetrologieFirmware, "V05", true) == 0 || Operators.CompareString(pMetrologieFirmware, "V05CO2STACK", true) == 0 || Operators.CompareString(pMetrologieFirmware, "V05GDCR2R", true) == 0)
					{
						accuracy_I_AC = 0.001F;
						intDezimalstellen = 3;
						if (sngmaxCurrent > 0.1f)
						{
							this.accuracy_I_AC = 0.002F;
							intDezimalstellen = 3;
						}
						if (sngmaxCurrent > 0.2f)
						{
							this.accuracy_I_AC = 0.005F;
							intDezimalstellen = 3;
						}
						if (sngmaxCurrent > 0.5f)
						{
							this.accuracy_I_AC = 0.01F;
							intDezimalstellen = 2;
						}
						if (sngmaxCurrent > 1)
						{
							this.accuracy_I_AC = 0.02F;
							intDezimalstellen = 2;
						}
						if (sngmaxCurrent > 2)
						{
							this.accuracy_I_AC = 0.05F;
							intDezimalstellen = 2;
						}
						if (sngmaxCurrent > 5)
						{
							this.accuracy_I_AC = 0.1F;
							intDezimalstellen = 1;
						}
						if (sngmaxCurrent > 10)
						{
							this.accuracy_I_AC = 0.2F;
							intDezimalstellen = 1;
						}
						if (sngmaxCurrent > 20)
						{
							this.accuracy_I_AC = 0.5F;
							intDezimalstellen = 1;
						}
						if (sngmaxCurrent > 50)
						{
							this.accuracy_I_AC = 1;
							intDezimalstellen = 0;
						}
						if (sngmaxCurrent > 100)
						{
							this.accuracy_I_AC = 2;
							intDezimalstellen = 0;
						}
						if (sngmaxCurrent > 200)
						{
							this.accuracy_I_AC = 5;
							intDezimalstellen = 0;
						}
						if (sngmaxCurrent > 500)
						{
							this.accuracy_I_AC = 10;
							intDezimalstellen = 0;
						}
						if (sngmaxCurrent > 1000)
						{
							this.accuracy_I_AC = 20;
							intDezimalstellen = 0;
						}
						if (sngmaxCurrent > 2000)
						{
							this.accuracy_I_AC = 50;
							intDezimalstellen = 0;
						}
						if (sngmaxCurrent > 5000)
						{
							this.accuracy_I_AC = 100;
							intDezimalstellen = 0;
						}
						pDezimalstellen_I_diff = intDezimalstellen;
					}
					else
					{
						MsgBoxResult messageBoxResult = Globals.MsgBox(Texts.GetString(TextKeys.Msg.StString48), "", MsgBoxStyle.OkOnly);
                    }
				}
			}
			return functionReturnValue;
		}

		// *******************************************************************************************

		private long GetMultiplikator(float pWert)
		{
			// Counts how many decades pWert lies below 1000 (0 at 1000 or more, up to 10 below
			// 0.000001). It maps 0–3 to 1, 4–6 to 1000, 7–9 to 1000000 and 10 to 1000000000.
			// Example: 0.05 gives 5 and so 1000; zero, negative values and NaN all give 10.
			int intStellen = 10;
			if (pWert >= 0.000001f)
				intStellen = 9;
			if (pWert >= 0.00001f)
				intStellen = 8;
			if (pWert >= 0.0001f)
				intStellen = 7;
			if (pWert >= 0.001f)
				intStellen = 6;
			if (pWert >= 0.01f)
				intStellen = 5;
			if (pWert >= 0.1f)
				intStellen = 4;
			if (pWert >= 1f)
				intStellen = 3;
			if (pWert >= 10f)
				intStellen = 2;
			if (pWert >= 100f)
				intStellen = 1;
			if (pWert >= 1000f)
				intStellen = 0;

			long lngMultiplikator = 0;
			switch (intStellen)
			{
				case 0:
				case 1:
				case 2:
				case 3:
					lngMultiplikator = 1L;
					break;
				case 4:
				case 5:
				case 6:
					lngMultiplikator = 1000L;
					break;
				case 7:
				case 8:
				case 9:
					lngMultiplikator = 1000000L;
					break;
				case 10:
					lngMultiplikator = 1000000000L;
					break;
			}
			return lngMultiplikator;
		}

		// *******************************************************************************************

		internal int calc_BeginningOfScan(float pSngPrecision)
		{
			// Finds the first i in the derivative range where the smoothed current rises across
			// pSngPrecision. It converts the distance from intAktiveWerteA into whole
			// microseconds, truncated. Without a crossing, the loop ends at intDynEnde and that
			// index is used. Reads the index fields and sngIMittel left by the latest
			// MesswerteAufbereiten run.
			int i;
			int _Loop_To = checked(intDynEnde - 1);
			for (i = intDynStart; i <= _Loop_To; i++)
			{
				if (sngIMittel[i] < pSngPrecision & sngIMittel[checked(i + 1)] >= pSngPrecision)
				{
					break;
				}
			}
			return checked((int) Conversion.Fix((i - intAktiveWerteA) * lngTimeFaktor * 1E-09 * 1E+06));
		}

		/// <summary>
		/// Uses the same current ladder as the V03 branch of SetIndMulti, without decimal places,
		/// stores the step in accuracy_I_AC and returns it. Example: 0.3 gives 0.005, and exactly
		/// 0.5 still gives 0.005 because each test is strict.
		/// </summary>
		internal float calc_accuracy_I(float pSngCurrent)
		{
			accuracy_I_AC = 0.001F;
			if (pSngCurrent > 0.1f)
			{
				accuracy_I_AC = 0.002F;
			}
			if (pSngCurrent > 0.2f)
			{
				accuracy_I_AC = 0.005F;
			}
			if (pSngCurrent > 0.5f)
			{
				accuracy_I_AC = 0.01F;
			}
			if (pSngCurrent > 1)
			{
				accuracy_I_AC = 0.02F;
			}
			if (pSngCurrent > 2)
			{
				accuracy_I_AC = 0.05F;
			}
			if (pSngCurrent > 5)
			{
				accuracy_I_AC = 0.1F;
			}
			if (pSngCurrent > 10)
			{
				accuracy_I_AC = 0.2F;
			}
			if (pSngCurrent > 20)
			{
				accuracy_I_AC = 0.5F;
			}
			if (pSngCurrent > 50)
			{
				accuracy_I_AC = 1;
			}
			if (pSngCurrent > 100)
			{
				accuracy_I_AC = 2;
			}
			if (pSngCurrent > 200)
			{
				accuracy_I_AC = 5;
			}
			if (pSngCurrent > 500)
			{
				accuracy_I_AC = 10;
			}
			if (pSngCurrent > 1000)
			{
				accuracy_I_AC = 20;
			}
			if (pSngCurrent > 2000)
			{
				accuracy_I_AC = 50;
			}
			if (pSngCurrent > 5000)
			{
				accuracy_I_AC = 100;
			}
			return accuracy_I_AC;
		}

		// *******************************************************************************************

		internal void MesswerteAufbereitenFehler_Schleife0A()
		{
			// Shows an error box, then records the exception text. The 5Percent variant below
			// differs only in the exception text key.
			string esString;
			esString = Texts.GetString(TextKeys.Regelwerk.StString68);
			Globals.ErrorBox(Texts.GetString(TextKeys.Msg.StString123), Texts.GetString(TextKeys.Msg.StString11), MsgBoxStyle.Exclamation);
			Globals.SetHMException(esString);
		}
		
		internal void MesswerteAufbereitenFehler_Schleife5Percent()
		{
			string esString;
			esString = Texts.GetString(TextKeys.Regelwerk.StString67);
			Globals.ErrorBox(Texts.GetString(TextKeys.Msg.StString123), Texts.GetString(TextKeys.Msg.StString11), MsgBoxStyle.Exclamation);
			Globals.SetHMException(esString);
		}

		// *******************************************************************************************

		public bool GetInternalValue(int pNr, ref object pValue, object pParam1 = null)
		{
			// Dispatches on pNr: 1 gives the accuracy for the current in pParam1, 2 the serial
			// number, 6 the scan start in microseconds for the threshold in pParam1, and 7 the
			// text for the key in pParam1, each returning true. 16 puts the language into pValue
			// but returns false. Any other number leaves pValue unchanged and returns false.
			bool functionReturnValue = default;
			switch (pNr)
			{
				case 1:
					functionReturnValue = true;
					pValue = calc_accuracy_I(Conversions.ToSingle(pParam1));
					break;
				case 6:
					functionReturnValue = true;
					pValue = calc_BeginningOfScan(Conversions.ToSingle(pParam1));
					break;
				case 7:
					functionReturnValue = true;
					pValue = Texts.GetString(Conversions.ToString(pParam1));
					break;
				case 16:
					pValue = Globals.m_Sprache;
					break;
				case 2:
					functionReturnValue = true;
					pValue = Device.GetSerialNo();
					break;
			}
			return functionReturnValue;
		}

		// *******************************************************************************************

		public bool SetInternalValue(int pNr, ref object pValue)
		{
			// Sets the shared language (16), message destination (17) or report destination (20).
			// The conversions throw on values they cannot convert, and every other number is
			// ignored yet still returns true.
			switch (pNr)
			{
				case 16:
					Globals.m_Sprache = Conversions.ToString(pValue);
					break;
				case 17:
					Globals.m_MsgDest = Conversions.ToInteger(pValue);
					break;
				case 20:
					Globals.m_ReportDest = Conversions.ToInteger(pValue);
					break;
			}
			
			return true;
		}
		
		// *******************************************************************************************

		[MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
		public string GetVersion()
		{
			// Joins Major, Minor and Build of the executing assembly with dots; the revision part
			// is left out.
			string[] esString = new string[5];

			esString[0] = Conversions.ToString(Assembly.GetExecutingAssembly().GetName().Version.Major);
			esString[1] = ".";
			esString[2] = Conversions.ToString(Assembly.GetExecutingAssembly().GetName().Version.Minor);
			esString[3] = ".";
			esString[4] = Conversions.ToString(Assembly.GetExecutingAssembly().GetName().Version.Build);
			return string.Concat(esString);
		}

		// *******************************************************************************************

		[OptionText()]
		private class Set3PhVerlust
		{
			/// <summary>
			/// Bundles the maximum current, maximum voltage and psngF0 captured at the start of a
			/// three-phase run; Set3PhSpulenwerte reads psngF0 to decide on the correction.
			/// </summary>
			public readonly float psngMaxI;
			public readonly float psngUmax;
			public readonly float psngF0;
			public Set3PhVerlust(float psngMaxI, float psngUmax, float psngF0)
			{
				this.psngMaxI = psngMaxI;
				this.psngUmax = psngUmax;
				this.psngF0 = psngF0;
			}
		}
		
		/// <summary>
		/// Snapshot of one processed record: two curves, a time in seconds, a flux curve and four
		/// index values.
		/// </summary>
		[OptionText()]
		private class Set3PhRitzForm
		{
			public readonly float[] ritzformTab1;
			public readonly float[] ritzformTab2;
			public readonly float Zeit;
			public readonly float[] FlussTab;
			public readonly int MesswertAnz;
			public readonly int MesswertAnz2;
			public readonly int EchterMesswertMin;
			public readonly int DynKorrNeu;
			/// <summary>
			/// Copies every entry of the three input arrays into new 4101-element arrays, so later
			/// clears or writes to the sources do not reach the snapshot. The first input may hold
			/// at most 4101 entries, and the other two must be at least as long as it.
			/// </summary>
			public Set3PhRitzForm(float[] ritzformTab1, float[] ritzformTab2, float Zeit, float[] FlussTab, int MesswertAnz, int MesswertAnz2, int EchterMesswertMin, int DynKorrNeu)
			{
				this.ritzformTab1 = new float[4101];
				this.ritzformTab2 = new float[4101];
				this.FlussTab = new float[4101];
				var loopTo = ritzformTab1.GetUpperBound(0);
				var i = 0;
				for (; i <= loopTo; i = checked(i + 1))
				{
					this.ritzformTab1[i] = ritzformTab1[i];
					this.ritzformTab2[i] = ritzformTab2[i];
					this.FlussTab[i] = FlussTab[i];
				}
				this.Zeit = Zeit;
				this.MesswertAnz = MesswertAnz;
				this.MesswertAnz2 = MesswertAnz2;
				this.EchterMesswertMin = EchterMesswertMin;
				this.DynKorrNeu = DynKorrNeu;
			}
		}
	}
}
