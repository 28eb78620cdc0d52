/*
 * Builds a two-page A4 alignment report as a PDF. Every label, value and file location is read as
 * a string from one per-user registry key and drawn at fixed coordinates over background images.
 * The constructor runs the steps in a required order: getLanguage fills the static fonts,
 * createPageOne adds the first page with its header, photos and logo, createPageTwo draws the
 * soft-foot results on that same page, createPageThree adds the second page with tolerances and
 * foot labels, and createPageFour draws results and signature on it before the document is saved.
 * The pageOne and pageTwo fields carry each page from the method that adds it to the method that
 * fills its lower half, so reordering those calls would draw onto a null page. Status codes become
 * tick, cross or near-miss icons through createTickOrCross, and image load errors are caught, so a
 * missing picture leaves a blank area.
 */
using System;
using O2S.Components.PDF4NET;
using O2S.Components.PDF4NET.Graphics;
using O2S.Components.PDF4NET.Graphics.Fonts;
using O2S.Components.PDF4NET.Graphics.Shapes;
using Microsoft.Win32;

namespace EvriRen
{
	/// <summary>
	/// Creating an instance performs the whole export; the constructor is the only public member,
	/// so the object is used just for that side effect.
	/// </summary>
	class CreatePDF
	{
		/// <summary>
		/// Folder prefix for every image. File names are appended by plain string concatenation, so
		/// the stored value must end with a path separator. It is read once when the type is first
		/// used, so later registry changes are not seen by later instances.
		/// </summary>
		private static string imagePath = GetRegKey("PDF_IMAGEPATH");
		private static string logoPath = GetRegKey("PDF_LOGOPATH");
		/// <summary>
		/// Width in points of each background half; the two 422.5-point halves starting at y 2.5
		/// end at 847.5, just inside a4Height.
		/// </summary>
		private const double a4Width = 595.0;
		private const double a4Height = 850.0;
		private const PDFPageSize A4 = PDFPageSize.PDFPageSize_A4;
		/// <summary>
		/// Pen widths for text outlines. Each text helper fills and strokes the glyphs in the same
		/// colour, so 0.8 thickens titles while 0.1 leaves body text near its plain weight.
		/// </summary>
		private const double BOLD_TEXT = 0.8;
		private const double REGULAR_TEXT = 0.1;
		/// <summary>
		/// Offset from the top-left corner at which the top background half starts; addPage uses it
		/// for both x and y.
		/// </summary>
		private const double TOP_MARGIN = 2.5;
		private const double backgroundImageWidth = 810.0;
		private const double backgroundImageHeight = 550.0;
		/// <summary>
		/// All positions are in points from the top-left corner of the portrait A4 page, with y
		/// growing downward, as titles near y 38 and footers at y 800 show.
		/// </summary>
		private const double TITLE_TEXT_X = 140;
		private const double TITLE_TEXT_Y = 38;
		private const double SOFT_FOOT_TITLE_X = 260;
		private const double SOFT_FOOT_TITLE_Y = 447;
		private const double SOFT_FOOT_BEFORE_X = 20;
		private const double SOFT_FOOT_BEFORE_Y = 490;
		private const double SOFT_FOOT_AFTER_X = 285;
		/// <summary>
		/// Soft-foot labels form a two-by-two grid per column, at x 60 and 242 and rows y 570 and
		/// 708. Each matching _TOT_ point places that label's status icon 4 or 5 points higher, so
		/// the 20-point icon lines up with the text.
		/// </summary>
		private const double SOFT_FOOT_BEFORE1_X = 60;
		private const double SOFT_FOOT_BEFORE1_Y = 570;
		private const double SOFT_FOOT_BEFORE1_TOT_X = 98;
		private const double SOFT_FOOT_BEFORE1_TOT_Y = 566;
		private const double SOFT_FOOT_BEFORE2_X = 242;
		private const double SOFT_FOOT_BEFORE2_Y = 570;
		private const double SOFT_FOOT_BEFORE2_TOT_X = 218;
		private const double SOFT_FOOT_BEFORE2_TOT_Y = 566;
		private const double SOFT_FOOT_BEFORE3_X = 60;
		private const double SOFT_FOOT_BEFORE3_Y = 708;
		private const double SOFT_FOOT_BEFORE3_TOT_X = 98;
		private const double SOFT_FOOT_BEFORE3_TOT_Y = 703;
		private const double SOFT_FOOT_BEFORE4_X = 242;
		private const double SOFT_FOOT_BEFORE4_Y = 708;
		private const double SOFT_FOOT_BEFORE4_TOT_X = 218;
		private const double SOFT_FOOT_BEFORE4_TOT_Y = 703;
		/// <summary>
		/// The after grid repeats the before grid shifted 260 points right (60 to 320, 242 to 502),
		/// with the same rows and icon offsets.
		/// </summary>
		private const double SOFT_FOOT_AFTER1_X = 320;
		private const double SOFT_FOOT_AFTER1_Y = 570;
		private const double SOFT_FOOT_AFTER1_TOT_X = 358;
		private const double SOFT_FOOT_AFTER1_TOT_Y = 566;
		private const double SOFT_FOOT_AFTER2_X = 502;
		private const double SOFT_FOOT_AFTER2_Y = 570;
		private const double SOFT_FOOT_AFTER2_TOT_X = 478;
		private const double SOFT_FOOT_AFTER2_TOT_Y = 566;
		private const double SOFT_FOOT_AFTER3_X = 320;
		private const double SOFT_FOOT_AFTER3_Y = 708;
		private const double SOFT_FOOT_AFTER3_TOT_X = 358;
		private const double SOFT_FOOT_AFTER3_TOT_Y = 703;
		private const double SOFT_FOOT_AFTER4_X = 502;
		private const double SOFT_FOOT_AFTER4_Y = 708;
		private const double SOFT_FOOT_AFTER4_TOT_X = 478;
		private const double SOFT_FOOT_AFTER4_TOT_Y = 703;
		/// <summary>
		/// Size of every status icon on both pages, including the inspection icons on the second
		/// page.
		/// </summary>
		private const double SOFT_FOOT_TOT_IMAGE_WIDTH = 20;
		private const double SOFT_FOOT_TOT_IMAGE_HEIGHT = 20;
		private const double SOFT_FOOT_FOOTER_X = 50;
		private const double SOFT_FOOT_FOOTER_Y = 800;
		private const double DIMENSION_TITLE_X = 245;
		private const double DIMENSION_TITLE_Y = 38;
		private const double TOLERANCES_X = 125;
		private const double TOLERANCES_Y = 105;
		private const double ANGLE_UNIT_X = 300;
		private const double ANGLE_UNIT_Y = 85;
		private const double MOVE_UNIT_X = 390;
		private const double MOVE_UNIT_Y = 85;
		private const double GAP_SIDE_UNIT_X = 460;
		private const double GAP_SIDE_UNIT_Y = 85;
		private const double ANGLE_SIDE_X = 320;
		private const double ANGLE_SIDE_Y = 110;
		private const double MOVE_SIDE_X = 390;
		private const double MOVE_SIDE_Y = 110;
		private const double GAP_SIDE_X = 450;
		private const double GAP_SIDE_Y = 110;
		/// <summary>
		/// Foot labels share the row y 393, spaced about 70 points apart from x 170 to 388.
		/// </summary>
		private const double PDF_FOOT_A_X = 170;
		private const double PDF_FOOT_A_Y = 393;
		private const double PDF_FOOT_D_X = 245;
		private const double PDF_FOOT_D_Y = 393;
		private const double PDF_FOOT_B_X = 318;
		private const double PDF_FOOT_B_Y = 393;
		private const double PDF_FOOT_C_X = 388;
		private const double PDF_FOOT_C_Y = 393;
		private const double ALIGNMENT_TITLE_X = 215;
		private const double ALIGNMENT_TITLE_Y = 447;
		private const double RES_TEXT_1_X = 50;
		private const double RES_TEXT_1_Y = 490;
		private const double AS_FOUND_1_TEXT_X = 225;
		private const double AS_FOUND_TEXT_1_Y = 490;
		private const double AS_CORRECTED_1_X = 395;
		private const double AS_CORRECTED_1_Y = 490;
		private const double VERTICAL_X = 50;
		private const double VERTICAL_Y = 620;
		private const double AS_FOUND_2_TEXT_X = 225;
		private const double AS_FOUND_TEXT_2_Y = 620;
		private const double AS_CORRECTED_2_X = 395;
		private const double AS_CORRECTED_2_Y = 620;
		/// <summary>
		/// Inspection block: the as-found value sits at x 290 with its status icon 60 points right
		/// at 350, and its unit caption sits just below in the tiny font. The REINSP_ values repeat
		/// this 175 points further right (290 to 465), and the BOTTOM_ variants repeat both 125
		/// points lower (525 to 650, 565 to 690).
		/// </summary>
		private const double INSP_ANGLE_SIDE_X = 290;
		private const double INSP_ANGLE_SIDE_Y = 525;
		private const double INSP_UNIT_ANGLE_X = 280;
		private const double INSP_UNIT_ANGLE_Y = 540;
		private const double INSP_ANGLE_SIDE_ICON_X = 350;
		private const double INSP_ANGLE_SIDE_ICON_Y = 525;
		private const double INSP_MOVE_SIDE_X = 290;
		private const double INSP_MOVE_SIDE_Y = 565;
		private const double INSP_UNIT_MOVE_X = 295;
		private const double INSP_UNIT_MOVE_Y = 577;
		private const double INSP_MOVE_SIDE_ICON_X = 350;
		private const double INSP_MOVE_SIDE_ICON_Y = 565;
		private const double REINSP_ANGLE_SIDE_X = 465;
		private const double REINSP_ANGLE_SIDE_Y = 525;
		private const double REINSP_UNIT_ANGLE_X = 455;
		private const double REINSP_UNIT_ANGLE_Y = 540;
		private const double REINSP_ANGLE_SIDE_ICON_X = 525;
		private const double REINSP_ANGLE_SIDE_ICON_Y = 525;
		private const double REINSP_MOVE_SIDE_X = 465;
		private const double REINSP_MOVE_SIDE_Y = 565;
		private const double REINSP_UNIT_MOVE_X = 470;
		private const double REINSP_UNIT_MOVE_Y = 577;
		private const double REINSP_MOVE_SIDE_ICON_X = 525;
		private const double REINSP_MOVE_SIDE_ICON_Y = 565;
		private const double BOTTOM_INSP_ANGLE_X = 290;
		private const double BOTTOM_INSP_ANGLE_Y = 650;
		private const double BOTTOM_INSP_UNIT_ANGLE_X = 280;
		private const double BOTTOM_INSP_UNIT_ANGLE_Y = 665;
		private const double BOTTOM_INSP_ANGLE_SIDE_ICON_X = 350;
		private const double BOTTOM_INSP_ANGLE_SIDE_ICON_Y = 650;
		private const double BOTTOM_INSP_MOVE_X = 290;
		private const double BOTTOM_INSP_MOVE_Y = 690;
		private const double BOTTOM_INSP_UNIT_MOVE_X = 295;
		private const double BOTTOM_INSP_UNIT_MOVE_Y = 702;
		private const double BOTTOM_INSP_MOVE_SIDE_ICON_X = 350;
		private const double BOTTOM_INSP_MOVE_SIDE_ICON_Y = 690;
		private const double BOTTOM_REINSP_ANGLE_X = 465;
		private const double BOTTOM_REINSP_ANGLE_Y = 650;
		private const double BOTTOM_REINSP_UNIT_ANGLE_X = 455;
		private const double BOTTOM_REINSP_UNIT_ANGLE_Y = 665;
		private const double BOTTOM_REINSP_ANGLE_SIDE_ICON_X = 525;
		private const double BOTTOM_REINSP_ANGLE_SIDE_ICON_Y = 650;
		private const double BOTTOM_REINSP_MOVE_X = 465;
		private const double BOTTOM_REINSP_MOVE_Y = 690;
		private const double BOTTOM_REINSP_UNIT_MOVE_X = 470;
		private const double BOTTOM_REINSP_UNIT_MOVE_Y = 702;
		private const double BOTTOM_REINSP_MOVE_SIDE_ICON_X = 525;
		private const double BOTTOM_REINSP_MOVE_SIDE_ICON_Y = 690;
		/// <summary>
		/// Signature line at y 750, with the date one 20-point line below it.
		/// </summary>
		private const double SIGNATURE_X = 50;
		private const double SIGNATURE_Y = 750;
		private const double SIGNATURE_DATE_X = 50;
		private const double SIGNATURE_DATE_Y = 770;
		private const double BACKLASH_TEXT_X = 270;
		private const double BACKLASH_TEXT_Y = 770;
		/// <summary>
		/// Right edge used for the right-aligned backlash text, so longer text grows leftward from
		/// x 550.
		/// </summary>
		private const double BACKLASH_RESULT_X = 550;
		private const double BACKLASH_RESULT_Y = 770;
		private const double REPORT_NAME_TEXT_X = 180;
		private const double REPORT_NAME_TEXT_Y = 80;
		/// <summary>
		/// Header info columns at x 60 and x 310, starting at y 120 and stepping by LINE_SIZE (20)
		/// to rows 140, 160 and 180.
		/// </summary>
		private const double PARAGRAPH_TEXT_LEFT_X = 60;
		private const double PARAGRAPH_RIGHT_TEXT_X = 310;
		private const double PARAGRAPH_TEXT_Y = 120;
		private const double COMMENT_TEXT_Y = 220;
		private const double LINE_SIZE = 20;
		/// <summary>
		/// Comment box 390 by 50 at (60, 220) ends at x 450 and y 270, left of the QR code and
		/// above the photo row.
		/// </summary>
		private const double COMMENT_BOX_WIDTH = 390;
		private const double COMMENT_BOX_HEIGHT = 50;
		/// <summary>
		/// Background file names, relative to imagePath. Each page gets a top image and a bottom
		/// image, with _gap variants chosen by PDF_GAP.
		/// </summary>
		private const string PAGE_ONE_BACKGROUND_IMAGE = "page1.png";
		private const string PAGE_TWO_BACKGROUND_IMAGE = "page2.png";
		private const string PAGE_THREE_BACKGROUND_IMAGE = "page3.png";
		private const string PAGE_THREE_BACKGROUND_IMAGE_GAP = "page3_gap.png";
		private const string PAGE_FOUR_BACKGROUND_IMAGE = "page4.png";
		private const string PAGE_FOUR_BACKGROUND_IMAGE_GAP = "page4_gap.png";
		private const string PHOTO_1_FILENAME = "photo1.jpg";
		private const string PHOTO_2_FILENAME = "photo2.jpg";
		private const string PHOTO_3_FILENAME = "photo3.jpg";
		private const string LOGO_FILENAME = "logoPDF.jpg";
		private const string QR_FILENAME = "qr.bmp";
		/// <summary>
		/// Three 162-point photos at x 47, 219 and 393 leave gaps of 10 and 12 points. The row runs
		/// from y 290 to 420, just above the bottom background half at 425.
		/// </summary>
		private const double PHOTO_1_X = 47;
		private const double PHOTO_2_X = 219;
		private const double PHOTO_3_X = 393;
		/// <summary>
		/// Box the logo is fitted into by drawImageKeepAspect, 75 by 75 at (50, 30).
		/// </summary>
		private const double LOGO_X = 50;
		private const double LOGO_Y = 30;
		private const double QR_X = 480;
		private const double QR_Y = 215;
		private const double PHOTO_WIDTH = 162;
		private const double PHOTO_HEIGHT = 130;
		private const double PHOTO_Y = 290;
		private const double QR_WIDTH = 60;
		private const double QR_HEIGHT = 60;
		private const double LOGO_WIDTH = 75;
		private const double LOGO_HEIGHT = 75;
		/// <summary>
		/// Colour components on the 0 to 255 scale; white is used for titles and grid labels drawn
		/// over the backgrounds.
		/// </summary>
		private static readonly PDFRgbColor BLACK_TEXT = new PDFRgbColor(0, 0, 0);
		private static readonly PDFRgbColor WHITE_TEXT = new PDFRgbColor(255, 255, 255);
		private static readonly PDFRgbColor RED_TEXT = new PDFRgbColor(255, 0, 0);

		private const string serialNumber = "YOUR-PDF4NET-SERIAL-NUMBER";

		/// <summary>
		/// Set by createPageOne and then drawn on by createPageTwo; it stays null until
		/// createPageOne runs.
		/// </summary>
		private PDFPage pageOne;
		/// <summary>
		/// Set by createPageThree and then drawn on by createPageFour.
		/// </summary>
		private PDFPage pageTwo;

		/// <summary>
		/// Static fonts assigned only in getLanguage; any drawing before it runs would pass a null
		/// font.
		/// </summary>
		private static PDFFontBase BIG_FONT;
		private static PDFFontBase MEDIUM_FONT;
		private static PDFFontBase SMALL_FONT;
		private static PDFFontBase TINY_FONT;
		/// <summary>
		/// The single document that addPage appends to; the constructor saves it once, after all
		/// drawing is done.
		/// </summary>
		private PDFDocument doc = new PDFDocument();


		public CreatePDF ()
		{
			string saveFilePath;
			saveFilePath = GetRegKey("PDF_OUTPATH");

			// Fonts must be chosen before any text is drawn, so this call comes first.
			getLanguage();
			createPageOne();
			createPageTwo();
			createPageThree();
			createPageFour();

			// Nothing is written until every page is complete, and no step catches errors except
			// the image helpers. An exception in any other drawing step therefore leaves no output
			// file.
			doc.Save(saveFilePath);
		}

		private void getLanguage()
		{
			// Only the exact value chi selects the SimSun face; any other value, including a
			// missing key (null), falls back to Tahoma.
			if (GetRegKey("CURRENTLANGUAGE") == "chi")
			{
				// Chinese
				string simsun = @"\internal\simsun_2_20.ttf";
				// Sizes 22, 18, 12 and 10 map to BIG, MEDIUM, SMALL and TINY, the same in both
				// branches.
				BIG_FONT = new TrueTypeFont(simsun, 22, true, true);
				MEDIUM_FONT = new TrueTypeFont(simsun, 18, true, true);
				SMALL_FONT = new TrueTypeFont(simsun, 12, true, true);
				TINY_FONT = new TrueTypeFont(simsun, 10, true, true);
			}
			else
			{
				// English
				string tahoma = @"\windows\tahoma.ttf";
				BIG_FONT = new TrueTypeFont(tahoma, 22, true, true);
				MEDIUM_FONT = new TrueTypeFont(tahoma, 18, true, true);
				SMALL_FONT = new TrueTypeFont(tahoma, 12, true, true);
				TINY_FONT = new TrueTypeFont(tahoma, 10, true, true);
			}
		}

		/// <summary>
		/// Create page four in the PDF.
		/// </summary>
		private void createPageFour()
		{

			// Draws onto pageTwo, the second PDF page added by createPageThree, filling the
			// results area of its lower half. The title is white and bold so it shows over the
			// background band near y 447.
			drawText(pageTwo, GetRegKey("PDF_RES_TEXT"),
				CreatePDF.WHITE_TEXT, ALIGNMENT_TITLE_X,
				ALIGNMENT_TITLE_Y, CreatePDF.BIG_FONT,
				CreatePDF.BOLD_TEXT);

			// Two result rows, each with a row caption followed by the as-found and as-corrected
			// headings. PDF_RES_TEXT3 and PDF_RES_TEXT4 are drawn twice, once for the row at y 490
			// and once for the row at y 620.
			drawText(pageTwo, GetRegKey("PDF_RES_TEXT1"),
				CreatePDF.BLACK_TEXT, RES_TEXT_1_X,
				RES_TEXT_1_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_RES_TEXT3"),
				CreatePDF.BLACK_TEXT, AS_FOUND_1_TEXT_X,
				AS_FOUND_TEXT_1_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_RES_TEXT4"),
				CreatePDF.BLACK_TEXT, AS_CORRECTED_1_X,
				AS_CORRECTED_1_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_RES_TEXT2"),
				CreatePDF.BLACK_TEXT, VERTICAL_X,
				VERTICAL_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_RES_TEXT3"),
				CreatePDF.BLACK_TEXT, AS_FOUND_2_TEXT_X,
				AS_FOUND_TEXT_2_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_RES_TEXT4"),
				CreatePDF.BLACK_TEXT, AS_CORRECTED_2_X,
				AS_CORRECTED_2_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_INSP_ANGLE_SIDE"),
				CreatePDF.BLACK_TEXT, INSP_ANGLE_SIDE_X,
				INSP_ANGLE_SIDE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Unit captions use TINY_FONT a little below each value; PDF_UNIT_ANGLE and
			// PDF_UNIT_MOVE are reused for every value in both blocks.
			drawText(pageTwo, GetRegKey("PDF_UNIT_ANGLE"),
				CreatePDF.BLACK_TEXT, INSP_UNIT_ANGLE_X,
				INSP_UNIT_ANGLE_Y, CreatePDF.TINY_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_INSP_MOVE_SIDE"),
				CreatePDF.BLACK_TEXT, INSP_MOVE_SIDE_X,
				INSP_MOVE_SIDE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_UNIT_MOVE"),
				CreatePDF.BLACK_TEXT, INSP_UNIT_MOVE_X,
				INSP_UNIT_MOVE_Y, CreatePDF.TINY_FONT,
				CreatePDF.REGULAR_TEXT);

			// Page argument 2 selects the plain icon names (tick.png, cross.png, almost.png). The
			// key is parsed as an integer, so it must hold a code that matches one of the Rows
			// cases.
			string insp_Angle_Card = createTickOrCross(
				GetRegKey("PDF_INSP_ANGLE_SIDE_ICON"), 2);

			drawImage(pageTwo, imagePath + insp_Angle_Card,
				INSP_ANGLE_SIDE_ICON_X, INSP_ANGLE_SIDE_ICON_Y,
				SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);

			string insp_Move_Card = createTickOrCross(
				GetRegKey("PDF_INSP_MOVE_SIDE_ICON"), 2);

			drawImage(pageTwo, imagePath + insp_Move_Card,
				INSP_MOVE_SIDE_ICON_X, INSP_MOVE_SIDE_ICON_Y,
				SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);

			//REINSP
			drawText(pageTwo, GetRegKey("PDF_REINSP_ANGLE_SIDE"),
				CreatePDF.BLACK_TEXT, REINSP_ANGLE_SIDE_X,
				REINSP_ANGLE_SIDE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_UNIT_ANGLE"),
				CreatePDF.BLACK_TEXT, REINSP_UNIT_ANGLE_X,
				REINSP_UNIT_ANGLE_Y, CreatePDF.TINY_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_REINSP_MOVE_SIDE"),
				CreatePDF.BLACK_TEXT, REINSP_MOVE_SIDE_X,
				REINSP_MOVE_SIDE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_UNIT_MOVE"),
				CreatePDF.BLACK_TEXT, REINSP_UNIT_MOVE_X,
				REINSP_UNIT_MOVE_Y, CreatePDF.TINY_FONT,
				CreatePDF.REGULAR_TEXT);

			// Re-inspection values and units are always drawn, but their icons appear only when
			// CORRECTION_PERFORMED is exactly 1. Any other value, or a missing key, leaves the
			// icon spots empty.
			if (GetRegKey("CORRECTION_PERFORMED") == "1")
			{

				string reinsp_Angle_Card = createTickOrCross(
					GetRegKey("PDF_REINSP_ANGLE_SIDE_ICON"), 2);

				drawImage(pageTwo, imagePath + reinsp_Angle_Card,
					REINSP_ANGLE_SIDE_ICON_X, REINSP_ANGLE_SIDE_ICON_Y,
					SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);

				string reinsp_Move_Card = createTickOrCross(
					GetRegKey("PDF_REINSP_MOVE_SIDE_ICON"), 2);

				drawImage(pageTwo, imagePath + reinsp_Move_Card,
					REINSP_MOVE_SIDE_ICON_X, REINSP_MOVE_SIDE_ICON_Y,
					SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);
			}

			//Bottom
			drawText(pageTwo, GetRegKey("PDF_INSP_ANGLE_TOP"),
				CreatePDF.BLACK_TEXT, BOTTOM_INSP_ANGLE_X,
				BOTTOM_INSP_ANGLE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_UNIT_ANGLE"),
				CreatePDF.BLACK_TEXT, BOTTOM_INSP_UNIT_ANGLE_X,
				BOTTOM_INSP_UNIT_ANGLE_Y, CreatePDF.TINY_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_INSP_MOVE_TOP"),
				CreatePDF.BLACK_TEXT, BOTTOM_INSP_MOVE_X,
				BOTTOM_INSP_MOVE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_UNIT_MOVE"),
				CreatePDF.BLACK_TEXT, BOTTOM_INSP_UNIT_MOVE_X,
				BOTTOM_INSP_UNIT_MOVE_Y, CreatePDF.TINY_FONT,
				CreatePDF.REGULAR_TEXT);

			// Second inspection block, reading the _TOP keys and drawn 125 points lower than the
			// first.
			string insp_Angle_Top_Card = createTickOrCross(
				GetRegKey("PDF_INSP_ANGLE_TOP_ICON"), 2);

			drawImage(pageTwo, imagePath + insp_Angle_Top_Card,
				BOTTOM_INSP_ANGLE_SIDE_ICON_X, BOTTOM_INSP_ANGLE_SIDE_ICON_Y,
				SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);

			string insp_Move_Top_Card = createTickOrCross(
				GetRegKey("PDF_INSP_MOVE_TOP_ICON"), 2);

			drawImage(pageTwo, imagePath + insp_Move_Top_Card,
				BOTTOM_INSP_MOVE_SIDE_ICON_X, BOTTOM_INSP_MOVE_SIDE_ICON_Y,
				SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);

			drawText(pageTwo, GetRegKey("PDF_REINSP_ANGLE_TOP"),
				CreatePDF.BLACK_TEXT, BOTTOM_REINSP_ANGLE_X,
				BOTTOM_REINSP_ANGLE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_UNIT_ANGLE"),
				CreatePDF.BLACK_TEXT, BOTTOM_REINSP_UNIT_ANGLE_X,
				BOTTOM_REINSP_UNIT_ANGLE_Y, CreatePDF.TINY_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_REINSP_MOVE_TOP"),
				CreatePDF.BLACK_TEXT, BOTTOM_REINSP_MOVE_X,
				BOTTOM_REINSP_MOVE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_UNIT_MOVE"),
				CreatePDF.BLACK_TEXT, BOTTOM_REINSP_UNIT_MOVE_X,
				BOTTOM_REINSP_UNIT_MOVE_Y, CreatePDF.TINY_FONT,
				CreatePDF.REGULAR_TEXT);

			// Same test as for the first block, so the re-inspection icons in both blocks appear
			// or are left out together.
			if (GetRegKey("CORRECTION_PERFORMED") == "1")
			{

				string reinsp_Angle_Top_Card = createTickOrCross(
					GetRegKey("PDF_REINSP_ANGLE_TOP_ICON"), 2);

				drawImage(pageTwo, imagePath + reinsp_Angle_Top_Card,
					BOTTOM_REINSP_ANGLE_SIDE_ICON_X, BOTTOM_REINSP_ANGLE_SIDE_ICON_Y,
					SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);

				string reinsp_Move_Top_Card = createTickOrCross(
					GetRegKey("PDF_REINSP_MOVE_TOP_ICON"), 2);

				drawImage(pageTwo, imagePath + reinsp_Move_Top_Card,
					BOTTOM_REINSP_MOVE_SIDE_ICON_X, BOTTOM_REINSP_MOVE_SIDE_ICON_Y,
					SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);
			}

			//signature
			drawText(pageTwo, GetRegKey("PDF_SIGNATURE"),
				CreatePDF.BLACK_TEXT, SIGNATURE_X,
				SIGNATURE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_SIGNATUREDATE"),
				CreatePDF.BLACK_TEXT, SIGNATURE_DATE_X,
				SIGNATURE_DATE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// String concatenation turns a missing value into an empty part, so backlash is never
			// null even when both keys are absent; it is right-aligned so it ends at x 550
			// whatever its length.
			string backlash = GetRegKey("PDF_BACKLASH_TEXT") + " " +
				GetRegKey("PDF_BACKLASH_RES");
			drawTextRight(pageTwo, backlash,
				CreatePDF.BLACK_TEXT, BACKLASH_RESULT_X,
				BACKLASH_RESULT_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Same footer key and position as on the first page.
			drawText(pageTwo, GetRegKey("PDF_SOFTFOOT_FOOTER"),
				CreatePDF.BLACK_TEXT, SOFT_FOOT_FOOTER_X,
				SOFT_FOOT_FOOTER_Y, CreatePDF.TINY_FONT,
				CreatePDF.REGULAR_TEXT);
		}

		/// <summary>
		/// Create page three in the PDF.
		/// </summary>
		private void createPageThree()
		{
			// Adds the second PDF page and stores it in pageTwo for createPageFour. PDF_GAP equal
			// to 1 swaps the top background for page3_gap.png, while the bottom half uses
			// page4.png in both branches.
			if (GetRegKey("PDF_GAP") == "1")
			{
				pageTwo = addPage(PDFPageOrientation.PDFPageOrientation_Landscape,
					CreatePDF.PAGE_THREE_BACKGROUND_IMAGE_GAP,
					CreatePDF.PAGE_FOUR_BACKGROUND_IMAGE);
			}
			else
			{
				pageTwo = addPage(PDFPageOrientation.PDFPageOrientation_Landscape,
					CreatePDF.PAGE_THREE_BACKGROUND_IMAGE,
					CreatePDF.PAGE_FOUR_BACKGROUND_IMAGE);
			}

			// The title is white and bold at the top band; the tolerance rows below it are black.
			drawText(pageTwo, GetRegKey("PDF_DIMEN"),
				CreatePDF.WHITE_TEXT, DIMENSION_TITLE_X,
				DIMENSION_TITLE_Y, CreatePDF.BIG_FONT,
				CreatePDF.BOLD_TEXT);

			// Tolerances.
			drawText(pageTwo, GetRegKey("PDF_TOL_TEXT"),
				CreatePDF.BLACK_TEXT, TOLERANCES_X,
				TOLERANCES_Y, CreatePDF.MEDIUM_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_UNIT_ANGLE"),
				CreatePDF.BLACK_TEXT, ANGLE_UNIT_X,
				ANGLE_UNIT_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_UNIT_MOVE"),
				CreatePDF.BLACK_TEXT, MOVE_UNIT_X,
				MOVE_UNIT_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_TOL_ANGLE_SIDE"),
				CreatePDF.BLACK_TEXT, ANGLE_SIDE_X,
				ANGLE_SIDE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageTwo, GetRegKey("PDF_TOL_MOVE_SIDE"),
				CreatePDF.BLACK_TEXT, MOVE_SIDE_X,
				MOVE_SIDE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// The coupling-diameter tolerance and its unit are drawn only when PDF_GAP is 1, the
			// same test that chose the gap background above.
			if (GetRegKey("PDF_GAP") == "1")
			{
				drawText(pageTwo, GetRegKey("PDF_TOL_COUP_DIAM"),
				CreatePDF.BLACK_TEXT, GAP_SIDE_X,
				GAP_SIDE_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

				drawText(pageTwo, GetRegKey("PDF_TOL_COUP_DIAM_UNIT"),
				CreatePDF.BLACK_TEXT, GAP_SIDE_UNIT_X,
				GAP_SIDE_UNIT_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);
			}

			// Foot A.
			drawText(pageTwo, GetRegKey("PDF_FOOTA"),
				CreatePDF.BLACK_TEXT, PDF_FOOT_A_X,
				PDF_FOOT_A_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Foot D.
			drawText(pageTwo, GetRegKey("PDF_FOOTD"),
				CreatePDF.BLACK_TEXT, PDF_FOOT_D_X,
				PDF_FOOT_D_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Foot B.
			drawText(pageTwo, GetRegKey("PDF_FOOTB"),
				CreatePDF.BLACK_TEXT, PDF_FOOT_B_X,
				PDF_FOOT_B_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Foot C.
			drawText(pageTwo, GetRegKey("PDF_FOOTC"),
				CreatePDF.BLACK_TEXT, PDF_FOOT_C_X,
				PDF_FOOT_C_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);
		}


		/// <summary>
		/// Create page two in the pdf.
		/// </summary>
		private void createPageTwo()
		{
			// Draws the soft-foot section onto the lower half of pageOne, so createPageOne must
			// have run first. The title at y 447 sits just below the 425 boundary where the bottom
			// background begins.
			drawText(pageOne, GetRegKey("PDF_SOFTFOOT"), CreatePDF.WHITE_TEXT,
					 SOFT_FOOT_TITLE_X, SOFT_FOOT_TITLE_Y,
					 CreatePDF.BIG_FONT, CreatePDF.BOLD_TEXT);

			// Colour flag for the before column: 0 paints its headline red and also skips all four
			// before-column icons, and any other value gives black text with icons. The key must
			// be present, since Equals is called on the returned string.
			string tol1 = GetRegKey("PDF_SOFTFOOT_BEFORETEXT1_COL");
			if (tol1.Equals("0"))
			{
				// The headline is centred in a 290-point box from x 20, so its centre is x 165.
				drawTextCentered(pageOne, GetRegKey("PDF_SOFTFOOT_BEFORETEXT1"),
					CreatePDF.RED_TEXT, SOFT_FOOT_BEFORE_X, SOFT_FOOT_BEFORE_Y, 290,
					CreatePDF.MEDIUM_FONT, CreatePDF.REGULAR_TEXT);
			}
			else
			{
				drawTextCentered(pageOne, GetRegKey("PDF_SOFTFOOT_BEFORETEXT1"),
					CreatePDF.BLACK_TEXT, SOFT_FOOT_BEFORE_X, SOFT_FOOT_BEFORE_Y, 290,
					CreatePDF.MEDIUM_FONT, CreatePDF.REGULAR_TEXT);
			}
			// Second headline line, 30 points below the first (490 to 520), matching the 30-point
			// box height drawTextCentered uses.
			drawTextCentered(pageOne, GetRegKey("PDF_SOFTFOOT_BEFORETEXT2"),
				CreatePDF.BLACK_TEXT, SOFT_FOOT_BEFORE_X, 520, 290,
				CreatePDF.MEDIUM_FONT, CreatePDF.REGULAR_TEXT);

			// Same flag for the after column, whose 290-point box from x 285 centres on x 430.
			string tol2 = GetRegKey("PDF_SOFTFOOT_AFTERTEXT1_COL");
			if (tol2.Equals("0"))
			{
				drawTextCentered(pageOne, GetRegKey("PDF_SOFTFOOT_AFTERTEXT1"),
					CreatePDF.RED_TEXT, SOFT_FOOT_AFTER_X, SOFT_FOOT_BEFORE_Y, 290,
					CreatePDF.MEDIUM_FONT, CreatePDF.REGULAR_TEXT);
			}
			else
			{
				drawTextCentered(pageOne, GetRegKey("PDF_SOFTFOOT_AFTERTEXT1"),
					CreatePDF.BLACK_TEXT, SOFT_FOOT_AFTER_X, SOFT_FOOT_BEFORE_Y, 290,
					CreatePDF.MEDIUM_FONT, CreatePDF.REGULAR_TEXT);
			}
			drawTextCentered(pageOne, GetRegKey("PDF_SOFTFOOT_AFTERTEXT2"),
				CreatePDF.BLACK_TEXT, SOFT_FOOT_AFTER_X, 520, 290,
				CreatePDF.MEDIUM_FONT, CreatePDF.REGULAR_TEXT);

			// The same 0 test sets the skip flag, so a red headline always comes with missing
			// icons in that column.
			drawSoftFootBefore(tol1.Equals("0"));
			drawSoftFootAfter(tol2.Equals("0"));

			drawText(pageOne, GetRegKey("PDF_SOFTFOOT_FOOTER"),
				CreatePDF.BLACK_TEXT, SOFT_FOOT_FOOTER_X,
				SOFT_FOOT_FOOTER_Y, CreatePDF.TINY_FONT,
				CreatePDF.REGULAR_TEXT);

		}
		/// <summary>
		/// Draws the four before-column labels in white and, unless skipped, one icon per label
		/// from its matching _TOL key. The labels are drawn either way.
		/// </summary>
		private void drawSoftFootBefore(bool skipped)
		{
			drawText(pageOne, GetRegKey("PDF_SOFTFOOT_BEFORE1"),
				CreatePDF.WHITE_TEXT, SOFT_FOOT_BEFORE1_X,
				SOFT_FOOT_BEFORE1_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Tolerance 1.
			if (!skipped)
			{
				// Page argument 1 selects the icon names ending in 2, such as tick2.png.
				string card1 = createTickOrCross(
					GetRegKey("PDF_SOFTFOOT_BEFORE1_TOL"), 1);

				drawImage(pageOne, imagePath + card1,
					SOFT_FOOT_BEFORE1_TOT_X, SOFT_FOOT_BEFORE1_TOT_Y,
					SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);
			}

			drawText(pageOne, GetRegKey("PDF_SOFTFOOT_BEFORE2"),
				CreatePDF.WHITE_TEXT, SOFT_FOOT_BEFORE2_X,
				SOFT_FOOT_BEFORE2_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Tolerance 2.
			if (!skipped)
			{
				string card2 = createTickOrCross(
					GetRegKey("PDF_SOFTFOOT_BEFORE2_TOL"), 1);

				drawImage(pageOne, imagePath + card2,
					SOFT_FOOT_BEFORE2_TOT_X, SOFT_FOOT_BEFORE2_TOT_Y,
					SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);
			}

			drawText(pageOne, GetRegKey("PDF_SOFTFOOT_BEFORE3"),
				CreatePDF.WHITE_TEXT, SOFT_FOOT_BEFORE3_X,
				SOFT_FOOT_BEFORE3_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Tolerance 3.
			if (!skipped)
			{
				string card3 = createTickOrCross(
					GetRegKey("PDF_SOFTFOOT_BEFORE3_TOL"), 1);

				drawImage(pageOne, imagePath + card3,
					SOFT_FOOT_BEFORE3_TOT_X, SOFT_FOOT_BEFORE3_TOT_Y,
					SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);
			}

			drawText(pageOne, GetRegKey("PDF_SOFTFOOT_BEFORE4"),
				CreatePDF.WHITE_TEXT, SOFT_FOOT_BEFORE4_X,
				SOFT_FOOT_BEFORE4_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Tolerance 4.
			if (!skipped)
			{
				string card4 = createTickOrCross(
					GetRegKey("PDF_SOFTFOOT_BEFORE4_TOL"), 1);

				drawImage(pageOne, imagePath + card4,
					SOFT_FOOT_BEFORE4_TOT_X, SOFT_FOOT_BEFORE4_TOT_Y,
					SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);
			}


		}
		/// <summary>
		/// Mirror of drawSoftFootBefore for the after column, using the AFTER keys and the grid 260
		/// points further right.
		/// </summary>
		private void drawSoftFootAfter(bool skipped)
		{
			drawText(pageOne, GetRegKey("PDF_SOFTFOOT_AFTER1"),
				CreatePDF.WHITE_TEXT, SOFT_FOOT_AFTER1_X,
				SOFT_FOOT_AFTER1_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Tolerance 5.
			if (!skipped)
			{
				string card5 = createTickOrCross(GetRegKey("PDF_SOFTFOOT_AFTER1_TOL"), 1);

				drawImage(pageOne, imagePath + card5,
					SOFT_FOOT_AFTER1_TOT_X, SOFT_FOOT_AFTER1_TOT_Y,
					SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);
			}

			drawText(pageOne, GetRegKey("PDF_SOFTFOOT_AFTER2"),
				CreatePDF.WHITE_TEXT,
				SOFT_FOOT_AFTER2_X, SOFT_FOOT_AFTER2_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Tolerance 6.
			if (!skipped)
			{
				string card6 = createTickOrCross(GetRegKey("PDF_SOFTFOOT_AFTER2_TOL"), 1);

				drawImage(pageOne, imagePath + card6,
					SOFT_FOOT_AFTER2_TOT_X, SOFT_FOOT_AFTER2_TOT_Y,
					SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);
			}

			drawText(pageOne, GetRegKey("PDF_SOFTFOOT_AFTER3"),
				CreatePDF.WHITE_TEXT, SOFT_FOOT_AFTER3_X,
				SOFT_FOOT_AFTER3_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Tolerance 7.
			string card7 = createTickOrCross(GetRegKey("PDF_SOFTFOOT_AFTER3_TOL"), 1);
			// card7 is computed above, before this check, so PDF_SOFTFOOT_AFTER3_TOL is parsed
			// even when the column is skipped and must still hold a recognised code then.
			if (!skipped)
			{
				drawImage(pageOne, imagePath + card7,
					SOFT_FOOT_AFTER3_TOT_X, SOFT_FOOT_AFTER3_TOT_Y,
					SOFT_FOOT_TOT_IMAGE_WIDTH, SOFT_FOOT_TOT_IMAGE_HEIGHT);
			}

			drawText(pageOne, GetRegKey("PDF_SOFTFOOT_AFTER4"),
				CreatePDF.WHITE_TEXT, SOFT_FOOT_AFTER4_X,
				SOFT_FOOT_AFTER4_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Tolerance 8.
			if (!skipped)
			{
				string card8 = createTickOrCross(GetRegKey("PDF_SOFTFOOT_AFTER4_TOL"),1);

				drawImage(pageOne, imagePath + card8,
					SOFT_FOOT_AFTER4_TOT_X,
					SOFT_FOOT_AFTER4_TOT_Y, SOFT_FOOT_TOT_IMAGE_WIDTH,
					SOFT_FOOT_TOT_IMAGE_HEIGHT);
			}

		}

		/// <summary>
		/// Maps a stored status code to an icon file name: the Rows cases In, Out and Close give
		/// the tick, cross and almost images. Page 2 selects the plain names, and any other page
		/// number selects the names ending in 2. Skipped yields null, and concatenating null leaves
		/// imagePath alone as the path, which drawImage's catch absorbs if loading fails.
		/// </summary>
		private string createTickOrCross(string value, int page)
		{

			// Convert.ToInt32 throws FormatException on non-numeric text and OverflowException
			// beyond the int range; a null string converts to 0, which then follows whichever Rows
			// case has that value.
			int val = System.Convert.ToInt32(value);

			string returnStr;

			switch (val)
			{
				case (int)Rows.Skipped:
					returnStr = null;
					break;
				case (int)Rows.In:
					if (page == 2)
					{
						returnStr = "tick.png";
					}
					else
					{
						returnStr = "tick2.png";
					}
					break;
				case (int)Rows.Out:
					if (page == 2)
					{
						returnStr = "cross.png";
					}
					else
					{
						returnStr = "cross2.png";
					}
					break;
				case (int)Rows.Close:
					if (page == 2)
					{
						returnStr = "almost.png";
					}
					else
					{
						returnStr = "almost2.png";
					}
					break;
				// Unmatched codes throw here. No caller catches this, so it aborts the whole
				// export before Save.
				default:
					throw new ArgumentException("Value has to be 0, 1 or 2");
			}
			return returnStr;
		}


		/// <summary>
		/// Create page one in the pdf.
		/// </summary>
		private void createPageOne()
		{
			// Adds the first PDF page with page1.png over page2.png and stores it in pageOne for
			// createPageTwo.
			pageOne = addPage(PDFPageOrientation.PDFPageOrientation_Landscape,
				  CreatePDF.PAGE_ONE_BACKGROUND_IMAGE,
				  CreatePDF.PAGE_TWO_BACKGROUND_IMAGE);

			drawText(pageOne, GetRegKey("PDF_MAINTITLE"), CreatePDF.WHITE_TEXT,
					 TITLE_TEXT_X, TITLE_TEXT_Y,
					 CreatePDF.BIG_FONT, CreatePDF.BOLD_TEXT);

			drawText(pageOne, GetRegKey("PDF_TITLE"),
				CreatePDF.BLACK_TEXT, REPORT_NAME_TEXT_X,
				REPORT_NAME_TEXT_Y, CreatePDF.MEDIUM_FONT,
				CreatePDF.REGULAR_TEXT);

			// Left info column: machine, operator, date and previous alignment at y 120, 140, 160
			// and 180. The 140 and 180 rows take their y from TITLE_TEXT_X and REPORT_NAME_TEXT_X,
			// so changing those constants moves these rows too.
			drawText(pageOne, GetRegKey("PDF_MACHINE_ID"),
				CreatePDF.BLACK_TEXT, PARAGRAPH_TEXT_LEFT_X,
				PARAGRAPH_TEXT_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageOne, GetRegKey("PDF_OPERATOR"),
				CreatePDF.BLACK_TEXT, PARAGRAPH_TEXT_LEFT_X,
				TITLE_TEXT_X, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageOne, GetRegKey("PDF_DATE"),
				CreatePDF.BLACK_TEXT, PARAGRAPH_TEXT_LEFT_X,
				160, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageOne, GetRegKey("PDF_PREVIOUS_ALIGN"),
				CreatePDF.BLACK_TEXT, PARAGRAPH_TEXT_LEFT_X,
				REPORT_NAME_TEXT_X, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			// Right info column at x 310 uses the same four row positions for instrument, the two
			// serial numbers and ambient.
			drawText(pageOne, GetRegKey("PDF_INSTRUMENT"),
				CreatePDF.BLACK_TEXT, PARAGRAPH_RIGHT_TEXT_X,
				PARAGRAPH_TEXT_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageOne, GetRegKey("PDF_SERIAL_NUMBERM"),
				CreatePDF.BLACK_TEXT, PARAGRAPH_RIGHT_TEXT_X,
				TITLE_TEXT_X, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageOne, GetRegKey("PDF_SERIAL_NUMBERS"),
				CreatePDF.BLACK_TEXT, PARAGRAPH_RIGHT_TEXT_X,
				160, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			drawText(pageOne, GetRegKey("PDF_AMBIENT"),
				CreatePDF.BLACK_TEXT, PARAGRAPH_RIGHT_TEXT_X,
				REPORT_NAME_TEXT_X, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT);

			string comments = GetRegKey("PDF_COMMENTS");

			// Comments are laid out inside the 390 by 50 box anchored top-left at (60, 220),
			// unlike the single-line drawText calls above.
			drawTextBox(pageOne, comments,
				CreatePDF.BLACK_TEXT, PARAGRAPH_TEXT_LEFT_X,
				COMMENT_TEXT_Y, CreatePDF.SMALL_FONT,
				CreatePDF.REGULAR_TEXT, COMMENT_BOX_WIDTH,
				COMMENT_BOX_HEIGHT, PDFTextAlign.PDFTextAlign_TopLeft);

			// Photos go through drawImage, which stretches each one to exactly 162 by 130. A
			// missing photo leaves its slot blank because load errors are caught.
			drawImage(pageOne, imagePath + CreatePDF.PHOTO_1_FILENAME,
				PHOTO_1_X, PHOTO_Y,
				PHOTO_WIDTH, PHOTO_HEIGHT);

			drawImage(pageOne, imagePath + CreatePDF.PHOTO_2_FILENAME,
				PHOTO_2_X, PHOTO_Y,
				PHOTO_WIDTH, PHOTO_HEIGHT);

			drawImage(pageOne, imagePath + CreatePDF.PHOTO_3_FILENAME,
				PHOTO_3_X, PHOTO_Y,
				PHOTO_WIDTH, PHOTO_HEIGHT);

			drawImage(pageOne, imagePath + CreatePDF.PHOTO_3_FILENAME,
				PHOTO_3_X, PHOTO_Y,
				PHOTO_WIDTH, PHOTO_HEIGHT);

			// Only the logo keeps its proportions, fitted inside the 75-point square.
			drawImageKeepAspect(pageOne, imagePath + LOGO_FILENAME,
								LOGO_X, LOGO_Y, LOGO_WIDTH, LOGO_HEIGHT);

			// QR code 60 by 60 at (480, 215), to the right of the comment box that ends at x 450.
			drawImage(pageOne, imagePath + CreatePDF.QR_FILENAME,
				QR_X, QR_Y, QR_WIDTH, QR_HEIGHT);
		}


		/// <summary>
		/// Create a new pdfPage and fill it with 2 pictures to make background.
		/// The photos bust be 810 by 550, which is an aspect ratio of 1.47.
		/// </summary>
		/// <param name="orientation">The orientation of page</param>
		/// <param name="imageTopBackgroundSrc">Top background image</param>
		/// <param name="imageBottomBackgroundSrc">Bottom background image</param>
		private PDFPage addPage(PDFPageOrientation orientation,
			string imageTopBackgroundSrc, string imageBottomBackgroundSrc)
		{
			// Each page is A4 portrait, with two 595 by 422.5 background halves stacked: the top
			// one from y 2.5 to 425 and the bottom one from 425 to 847.5.
			PDFPage page = doc.AddPage();
			page.Size = PDFPageSize.PDFPageSize_A4;
			page.Orientation = PDFPageOrientation.PDFPageOrientation_Portrait;
			//Draw backgorund image
			string filePath1 = imagePath + imageTopBackgroundSrc;
			string filePath2 = imagePath + imageBottomBackgroundSrc;

			PDFImage image =new PDFImage(imagePath +
				imageBottomBackgroundSrc);

			// Backgrounds are drawn first so that everything added later lands on top of them.
			drawImage(page, filePath1,
				TOP_MARGIN, TOP_MARGIN, a4Width, 422.5);

			drawImage(page, filePath2,
				TOP_MARGIN, 425, a4Width, 422.5);
			return page;
		}

		/// <summary>
		/// Scales an image to the largest size that fits the initialSizeX by initialSizeY box while
		/// keeping its width-to-height ratio, centres it horizontally in the box and aligns it to
		/// the box's top. Any error while loading or drawing is discarded.
		/// </summary>
		private void drawImageKeepAspect(PDFPage page, string imageFile,
			double xPosition, double yPosition, double initialSizeX,
			double initialSizeY)
		{
			try
			{
				PDFImage image = new PDFImage(imageFile);

				double w, h, aspectRatio;

				w = image.Width;
				h = image.Height;

				aspectRatio = 0.0;
				// The ratio is kept as a percentage: a 200 by 100 image gives 200, and a 100 by
				// 200 image gives 50.
				aspectRatio = (w * 100) / h;

				//Logo height and width
				double logoX, logoY;

				//Find the one that needs to be adjusted
				if (aspectRatio >= 100)
				{
					// Wide or square image: fill the width first. For ratio 200 in a 75-point box,
					// logoX is 75 and logoY is 75*100/200 = 37.5, which fits. If the height
					// overflows, it is clamped and the width is recomputed from it.
					logoX = initialSizeX;
					logoY = (logoX * 100) / aspectRatio;
					if (logoY > initialSizeY)
					{
						logoY = initialSizeY;
						logoX = (logoY * aspectRatio) / 100;
					}
				}
				else
				{
					// Tall image: fill the height first. For ratio 50, logoY is 75 and logoX is
					// 75*50/100 = 37.5. If the width overflows, it is clamped and the height is
					// recomputed from it.
					logoY = initialSizeY;
					logoX = (logoY * aspectRatio) / 100;
					if (logoX > initialSizeX)
					{
						logoX = initialSizeX;
						logoY = (logoX * 100) / aspectRatio;
					}
				}
				double xLogoMargin = 0.0;
				// Half the unused width shifts the image right; for the 37.5-wide case that is
				// (75-37.5)/2 = 18.75. The vertical margin stays 0, so the image sits at the top
				// of the box.
				double xActual = (initialSizeX - logoX) / 2;

				// The size is already computed with the right proportions, so the canvas is told
				// not to adjust the aspect again.
				page.Canvas.DrawImage(image, xPosition + xActual,
					yPosition + xLogoMargin, logoX, logoY, 0.0,
					PDFKeepAspectRatio.PDFKeepAspectRatio_No,
					PDFContentMirroring.PDFContentMirroring_None);
			}
			catch (Exception)
			{
			}
		} // drawImageKeepAspect

		/// <summary>
		/// Stretches the image to exactly width by height, ignoring its own proportions. Any
		/// exception from loading or drawing is caught and discarded, so a bad path gives no image
		/// and no error.
		/// </summary>
		private void drawImage(PDFPage page, string imageFile,
			double xPosition, double yPosition,
			double width, double height)
		{
			try
			{
				page.Canvas.DrawImage(new PDFImage(imageFile, 0), xPosition, yPosition,
					width, height, 0.0,      // rotate in degrees
					PDFKeepAspectRatio.PDFKeepAspectRatio_No,
					PDFContentMirroring.PDFContentMirroring_None);
			}
			catch (Exception)
			{
			} // catch
		} // drawImage

		/// <summary>
		/// Draw a text box on a given Page.
		/// </summary>
		private void drawTextBox(PDFPage page, string text,
			PDFRgbColor textColour, double xPosition,
			double yPosition, PDFFontBase font,
			double strokeWidth, double width, double height,
			PDFTextAlign alignment)

		{
			// set text on canvas

			PDFTextFormatOptions txtFormatOptions =
				new PDFTextFormatOptions();
			// The alignment applies within the width by height box whose top-left corner is at (x,
			// y); createPageOne passes top-left for the comments.
			txtFormatOptions.Align = alignment;

			// Fills and strokes the text in one colour, like the other text helpers; the text is
			// passed on without a null check.
			page.Canvas.DrawTextBox(
				 text, font, new PDFPen(textColour, strokeWidth),
				 new PDFBrush(textColour), xPosition, yPosition,
				 width, height, txtFormatOptions);
		}

		/// <summary>
		/// Draw text on canvas.
		/// </summary>
		private void drawText(PDFPage page, string text,
			PDFRgbColor textColour, double xPosition,
			double yPosition, PDFFontBase font,
			double strokeWidth)
		{
			// set text on canvas
			if (text == null)
			{
				// A null registry value becomes empty text, so the canvas always receives a
				// string.
				text = "";
			}
			else if (text.Length == 0)
			{
				text = "";
			}

			// Text is anchored at its top-left corner at (x, y), with rotation 0.
			page.Canvas.DrawText(text, font,
							new PDFPen(textColour, strokeWidth),
							new PDFBrush(textColour), xPosition, yPosition, 0.0,
							PDFTextAlign.PDFTextAlign_TopLeft);
		} // drawText

		/// <summary>
		/// Draw text on canvas.
		/// </summary>
		private void drawTextCentered(PDFPage page, string text,
			PDFRgbColor textColour, double xPosition, double yPosition,
			double width, PDFFontBase font, double strokeWidth)
		{
			// Centres text horizontally inside a box width points wide from xPosition. The box
			// height is LOGO_Y, 30 points, so changing the logo's y position also resizes these
			// boxes.
			PDFTextFormatOptions txtFormatOptions =
							new PDFTextFormatOptions();
			txtFormatOptions.Align = PDFTextAlign.PDFTextAlign_TopCenter;

			page.Canvas.DrawTextBox(
				 text, font, new PDFPen(textColour, strokeWidth),
				 new PDFBrush(textColour), xPosition, yPosition,
				 width, LOGO_Y, txtFormatOptions);
		}

		/// <summary>
		/// Draw text on canvas.
		/// </summary>
		private void drawTextRight(PDFPage page, string text,
			PDFRgbColor textColour, double xPosition, double yPosition,
			PDFFontBase font, double strokeWidth)
		{
			// set text on canvas
			page.Canvas.DrawText(text, font,
							new PDFPen(textColour, strokeWidth),
							new PDFBrush(textColour), xPosition, yPosition,
							0.0,
							PDFTextAlign.PDFTextAlign_TopRight);
		} // drawText

		/// <summary>
		/// Gets a value from register.
		/// </summary>
		/// <param name="key">The key value for what to get.</param>
		private static string GetRegKey(string key)
		{
			// Reads a named value under a fixed per-user Settings key. Registry.GetValue returns
			// null when the key or value is missing, and callers receive that null. A value stored
			// as a non-string type makes the cast throw InvalidCastException.
			return (string)Microsoft.Win32.Registry.GetValue
				("HKEY_CURRENT_USER\\Software\\ZenleVex\\CALNORA\\Settings",
				key, null);
		}

	}
}
