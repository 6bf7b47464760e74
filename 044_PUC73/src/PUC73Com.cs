/*
 * Holds the shared constants and plain data types for a checker of benefit-application data files.
 * It covers INI keys and XML file names, process return codes, code values for record fields,
 * error codes with their message texts, field titles for header, detail and trailer records, and
 * format-version strings. It also holds paging limits, folder and file names, and three structs
 * that carry per-file counts, header check results and list rows. The class has no methods. Its
 * const members are static by language rule and are reached through the type name. Its three bool
 * fields are per instance, so flags set on one instance are not seen through another.
 */
using System.Windows.Forms;


namespace PUC73
{
    /// <summary>
    /// Const values are compiled into every assembly that uses them, so changing one here takes
    /// effect only after the callers are rebuilt as well. The bool fields start false: canceled
    /// explicitly, the other two by default.
    /// </summary>
    public class PUC73Com
    {
        //市町村固有処理:開始
        public const string INI_KEY_XMLFILE_PRR01 = "PRR01";
        public const string INI_KEY_XMLFILE_PRR02 = "PRR02";
        public const string FILE_XML_PRR01 = "PRR01.xml";
        public const string FILE_XML_PRR02 = "PRR02.xml";

        /// <summary>
        /// These integer codes have string twins, ERR_CODE_607 and ERR_CODE_999, and message texts,
        /// ERR_MSG_607 and ERR_MSG_999, further down. The trailing comments repeat those messages,
        /// so a wording change needs each copy kept in step.
        /// </summary>
        public const int ERROR_607 = 607;//「不正な桁数のレコード、もしくは不正な改行コードが存在します」 
        public const int ERROR_999 = 999;//「国保連合会での受付処理が正常に行えません。国保連合会へお問合せください」

        /// <summary>
        /// Success is zero and every other result here is negative, so a test of result &lt; 0
        /// catches all failures and the cancel code; -5 to -7 are not assigned. RCERRORK and
        /// RCERRORS carry the same description and are told apart only by value.
        /// </summary>
        public const int NORMAL = 0;        // プログラムが正常に処理を終了
        public const int RCERROR = -1;      // プログラムに渡された入力データがシステム仕様に合致しない
        public const int RCERRORK = -2;     // 媒体固有のデータがシステム仕様に適合しないため、データ内容を継続して処理できない
        public const int RCERRORU = -3;     // データの内容が正しくない
        public const int RCERRORS = -4;     // 媒体固有のデータがシステム仕様に適合しないため、データ内容を継続して処理できない
        public const int CANCEL = -8;
        public const int SYSERROR = -9;     // プログラムの処理中に予期せぬエラーによって処理続行不能

        /// <summary>
        /// Media kinds are one-character strings matched as text, "1" for transmission and "2" for
        /// external, so a value such as "01" or " 1" would not match either.
        /// </summary>
        public const string DENSOU = "1";//伝送
        public const string GAIBU = "2";//外部
        /// <summary>
        ///     制度コード             
        /// </summary>
        public const string SEIDO_CD_SHIEN = "4";//年金生活者支援給付金

        /// <summary>
        /// Display name paired with system code "4" (SEIDO_CD_SHIEN) just above; a screen or list
        /// showing the code's name would use this text.
        /// </summary>
        public const string SEIDO_NAME_SHIEN = "支援給付金";

        /// <summary>
        ///  国保連合会コード
        /// </summary>
        public const string KOKIIKAN_CD_0 = "0";

        /// <summary>
        /// Like the other code values in this class, the two federation codes are exact strings, so
        /// comparisons must use string equality rather than numeric parsing.
        /// </summary>
        public const string KOKIIKAN_CD_1 = "1";

        /// <summary>
        ///  性別
        /// </summary>
        public const string SEIBETSU_MALE = "1"; //男

        /// <summary>
        /// Sex codes follow the same rule: "1" is male and "2" is female, and any other value
        /// matches neither constant.
        /// </summary>
        public const string SEIBETSU_FEMALE = "2"; //女

        /// <summary>
        ///  データ種別
        /// </summary>
        public const string DATATYPE_SHIENKIN = "Z42";

        /// <summary>
        /// Data type codes are three-character strings; Z41 sits beside Z42 and differs from it
        /// only in the final digit.
        /// </summary>
        public const string DATATYPE_SHIENKIN_N = "Z41";

        /// <summary>
        /// 有効(未使用) 
        /// </summary>
        public const string YUKO_1 = "1";

        public const string YUKO_2 = "2";

        /// <summary>
        /// 年金保険者コード
        /// </summary>
        public const string NENKINHOKENSYACD_501 = "501"; //北海道国民年金

        /// <summary>
        /// Insurer codes are three-digit strings. 594 through 606 form an unbroken run, 684 to 686
        /// are mutual aid associations, 700 is employees' pension, and 999 stands for any other
        /// insurer. A range test such as 594–606 needs the text parsed to a number first.
        /// </summary>
        public const string NENKINHOKENSYACD_594 = "594"; //函館国民年金
        public const string NENKINHOKENSYACD_595 = "595"; //五稜郭国民年金
        public const string NENKINHOKENSYACD_596 = "596"; //札幌国民年金
        public const string NENKINHOKENSYACD_597 = "597"; //北光国民年金
        public const string NENKINHOKENSYACD_598 = "598"; //旭川国民年金
        public const string NENKINHOKENSYACD_599 = "599"; //帯広国民年金
        public const string NENKINHOKENSYACD_600 = "600"; //釧路国民年金
        public const string NENKINHOKENSYACD_601 = "601"; //北見国民年金
        public const string NENKINHOKENSYACD_602 = "602"; //室蘭国民年金
        public const string NENKINHOKENSYACD_603 = "603"; //北見東国民年金
        public const string NENKINHOKENSYACD_604 = "604"; //大麻国民年金
        public const string NENKINHOKENSYACD_605 = "605"; //滝川国民年金
        public const string NENKINHOKENSYACD_606 = "606"; //名寄国民年金
        public const string NENKINHOKENSYACD_684 = "684"; //共済組合
        public const string NENKINHOKENSYACD_685 = "685"; //運輸省共済組合
        public const string NENKINHOKENSYACD_686 = "686"; //学校共済組合
        public const string NENKINHOKENSYACD_700 = "700"; //厚生年金
        public const string NENKINHOKENSYACD_999 = "999"; //その他
        /// <summary>
        /// 通知_月次区分
        /// </summary>
        public const string TSUCHI_GETSUJI_71 = "71"; //支援給付金

        /// <summary>
        /// 事務区分_年次
        /// </summary>
        public const string JIMUKUBUN_NENJI_10 = "10"; //老齢（世帯内状況調査）

        /// <summary>
        /// Yearly work categories: 10 is old-age with a household status survey, 20 is old-age with
        /// a household taxation survey, and 30 is disability or survivor with an income statement.
        /// </summary>
        public const string JIMUKUBUN_NENJI_20 = "20"; //老齢（世帯課税状況調査）

        public const string JIMUKUBUN_NENJI_30 = "30"; //障害／遺族（所得調書）

        /// <summary>
        /// エラーコード
        /// </summary>
        //ヘッダ項目
        public const string ERR_CODE_301 = "301";

        /// <summary>
        /// Header-field error codes run from 301 through 314 without gaps.
        /// </summary>
        public const string ERR_CODE_302 = "302";
        public const string ERR_CODE_303 = "303";
        public const string ERR_CODE_304 = "304";
        public const string ERR_CODE_305 = "305";
        public const string ERR_CODE_306 = "306";
        public const string ERR_CODE_307 = "307";
        public const string ERR_CODE_308 = "308";
        public const string ERR_CODE_309 = "309";
        public const string ERR_CODE_310 = "310";
        public const string ERR_CODE_311 = "311";
        public const string ERR_CODE_312 = "312";
        public const string ERR_CODE_313 = "313";
        public const string ERR_CODE_314 = "314";

        //非所得申請情報
        public const string ERR_CODE_401 = "401";
        /// <summary>
        /// Error codes for non-income application records run from 401 through 498 without gaps,
        /// one constant per code.
        /// </summary>
        public const string ERR_CODE_402 = "402";
        public const string ERR_CODE_403 = "403";
        public const string ERR_CODE_404 = "404";
        public const string ERR_CODE_405 = "405";
        public const string ERR_CODE_406 = "406";
        public const string ERR_CODE_407 = "407";
        public const string ERR_CODE_408 = "408";
        public const string ERR_CODE_409 = "409";
        public const string ERR_CODE_410 = "410";
        public const string ERR_CODE_411 = "411";
        public const string ERR_CODE_412 = "412";
        public const string ERR_CODE_413 = "413";
        public const string ERR_CODE_414 = "414";
        public const string ERR_CODE_415 = "415";
        public const string ERR_CODE_416 = "416";
        public const string ERR_CODE_417 = "417";
        public const string ERR_CODE_418 = "418";
        public const string ERR_CODE_419 = "419";
        public const string ERR_CODE_420 = "420";
        public const string ERR_CODE_421 = "421";
        public const string ERR_CODE_422 = "422";
        public const string ERR_CODE_423 = "423";
        public const string ERR_CODE_424 = "424";
        public const string ERR_CODE_425 = "425";
        public const string ERR_CODE_426 = "426";
        public const string ERR_CODE_427 = "427";
        public const string ERR_CODE_428 = "428";
        public const string ERR_CODE_429 = "429";
        public const string ERR_CODE_430 = "430";
        public const string ERR_CODE_431 = "431";
        public const string ERR_CODE_432 = "432";
        public const string ERR_CODE_433 = "433";
        public const string ERR_CODE_434 = "434";
        public const string ERR_CODE_435 = "435";
        public const string ERR_CODE_436 = "436";
        public const string ERR_CODE_437 = "437";
        public const string ERR_CODE_438 = "438";
        public const string ERR_CODE_439 = "439";
        public const string ERR_CODE_440 = "440";
        public const string ERR_CODE_441 = "441";
        public const string ERR_CODE_442 = "442";
        public const string ERR_CODE_443 = "443";
        public const string ERR_CODE_444 = "444";
        public const string ERR_CODE_445 = "445";
        public const string ERR_CODE_446 = "446";
        public const string ERR_CODE_447 = "447";
        public const string ERR_CODE_448 = "448";
        public const string ERR_CODE_449 = "449";
        public const string ERR_CODE_450 = "450";
        public const string ERR_CODE_451 = "451";
        public const string ERR_CODE_452 = "452";
        public const string ERR_CODE_453 = "453";
        public const string ERR_CODE_454 = "454";
        public const string ERR_CODE_455 = "455";
        public const string ERR_CODE_456 = "456";
        public const string ERR_CODE_457 = "457";
        public const string ERR_CODE_458 = "458";
        public const string ERR_CODE_459 = "459";
        public const string ERR_CODE_460 = "460";
        public const string ERR_CODE_461 = "461";
        public const string ERR_CODE_462 = "462";
        public const string ERR_CODE_463 = "463";
        public const string ERR_CODE_464 = "464";
        public const string ERR_CODE_465 = "465";
        public const string ERR_CODE_466 = "466";
        public const string ERR_CODE_467 = "467";
        public const string ERR_CODE_468 = "468";
        public const string ERR_CODE_469 = "469";
        public const string ERR_CODE_470 = "470";
        public const string ERR_CODE_471 = "471";
        public const string ERR_CODE_472 = "472";
        public const string ERR_CODE_473 = "473";
        public const string ERR_CODE_474 = "474";
        public const string ERR_CODE_475 = "475";
        public const string ERR_CODE_476 = "476";
        public const string ERR_CODE_477 = "477";
        public const string ERR_CODE_478 = "478";
        public const string ERR_CODE_479 = "479";
        public const string ERR_CODE_480 = "480";
        public const string ERR_CODE_481 = "481";
        public const string ERR_CODE_482 = "482";
        public const string ERR_CODE_483 = "483";
        public const string ERR_CODE_484 = "484";
        public const string ERR_CODE_485 = "485";
        public const string ERR_CODE_486 = "486";
        public const string ERR_CODE_487 = "487";
        public const string ERR_CODE_488 = "488";
        public const string ERR_CODE_489 = "489";
        public const string ERR_CODE_490 = "490";
        public const string ERR_CODE_491 = "491";
        public const string ERR_CODE_492 = "492";
        public const string ERR_CODE_493 = "493";
        public const string ERR_CODE_494 = "494";
        public const string ERR_CODE_495 = "495";
        public const string ERR_CODE_496 = "496";
        public const string ERR_CODE_497 = "497";
        public const string ERR_CODE_498 = "498";

        //障害給付金申請情報
        public const string ERR_CODE_501 = "501";
        /// <summary>
        /// Error codes for disability benefit application records run from 501 through 516 without
        /// gaps.
        /// </summary>
        public const string ERR_CODE_502 = "502";
        public const string ERR_CODE_503 = "503";
        public const string ERR_CODE_504 = "504";
        public const string ERR_CODE_505 = "505";
        public const string ERR_CODE_506 = "506";
        public const string ERR_CODE_507 = "507";
        public const string ERR_CODE_508 = "508";
        public const string ERR_CODE_509 = "509";
        public const string ERR_CODE_510 = "510";
        public const string ERR_CODE_511 = "511";
        public const string ERR_CODE_512 = "512";
        public const string ERR_CODE_513 = "513";
        public const string ERR_CODE_514 = "514";
        public const string ERR_CODE_515 = "515";
        public const string ERR_CODE_516 = "516";

        //トレーラ項目
        public const string ERR_CODE_601 = "601";

        /// <summary>
        /// Trailer codes skip 603 to 605, 608 and 610. Of the six trailer codes, every one except
        /// 601 has a matching ERR_MSG_ text below.
        /// </summary>
        public const string ERR_CODE_602 = "602";
        public const string ERR_CODE_606 = "606";
        public const string ERR_CODE_607 = "607";
        public const string ERR_CODE_609 = "609";
        public const string ERR_CODE_611 = "611";

        //エンド項目
        public const string ERR_CODE_999 = "999";

        //メッセージ           
        public const string ERR_MSG_999 = "国保連合会での受付処理が正常に行えません。国保連合会へお問合せください。"; //999

        /// <summary>
        /// Each message constant's numeric suffix matches the ERR_CODE_ string with the same
        /// digits. This class holds no table joining a code to its text, so that pairing is made by
        /// name.
        /// </summary>
        public const string ERR_MSG_602 = "ソート順が不正です。"; //602
        public const string ERR_MSG_606 = "通知内容コードが国保連合会の受付期間外です。"; //606

        public const string ERR_MSG_607 = "不正な桁数のレコード、もしくは不正な改行コードが存在します。"; //607

        public const string ERR_MSG_609 = "市町村コードが異なるレコードが存在します。"; //609

        /// <summary>
        /// One code covers two conditions, an invalid creation date or a creation date earlier than
        /// the judgement date, so the message alone does not say which one failed.
        /// </summary>
        public const string ERR_MSG_611 = "管理レコードの作成年月日が不正、あるいは判定年月日より過去日です。"; //611

        //市町村固有処理：終了

        //２０１０年度対応始め

        //障害給付金支給申請データファイル

        //●ヘッダーレコード
        // データ項目名

        //固定
        public const string ITEM_TITLE_RECORDKBN = "レコード区分";
        
        /// <summary>
        /// Titles are display labels, not lookup keys. The reserve titles state their width inside
        /// the text (475 and 470 digits), so a width change means editing the label too.
        /// </summary>
        public const string ITEM_TITLE_SHICYOSONCD = "市町村コード";
        
        public const string ITEM_TITLE_NENKINHOKENSYACD = "年金保険者コード";
        
        public const string ITEM_TITLE_TSUCHICD = "通知内容コード";
        
        public const string ITEM_TITLE_MEDIACD = "媒体コード";
        
        public const string ITEM_TITLE_SEIDOCD = "制度コード";
        
        public const string ITEM_TITLE_CREATEDATE = "作成年月日";
        
        public const string ITEM_TITLE_PROVEINCOMEYH = "所得証明対象年";
        
        public const string ITEM_TITLE_YOBI475 = "予備（４７５桁）";
        
        public const string ITEM_TITLE_YOBI470 = "予備（４７０桁）";

        //▲非所得

        //●非所得申請情報

        //データ項目名

        //固定
        public const string ITEM_TITLE_YOBI1 = "予備（１桁）";
        
        /// <summary>
        /// Titles for the non-income application record's fields; three reserve widths (1, 4 and 3
        /// digits) each get their own label.
        /// </summary>
        public const string ITEM_TITLE_NENKINNO = "基礎年金番号";
        
        public const string ITEM_TITLE_YOBI4 = "予備（４桁）";
        
        public const string ITEM_TITLE_YOBI3 = "予備（３桁）";
        
        public const string ITEM_TITLE_BIRTHDAY = "生年月日";
        
        public const string ITEM_TITLE_SEX = "性別";
        
        public const string ITEM_TITLE_NAMEK = "氏名（カナ）";
        
        public const string ITEM_TITLE_NAMEC = "氏名（漢字）";
        
        /// <summary>
        /// The name and address each have their own shift-code title, placed after the matching
        /// kana and kanji fields.
        /// </summary>
        public const string ITEM_TITLE_SHIFTCD_N = "シフトコード（氏名）";
        
        public const string ITEM_TITLE_YUBINNO = "郵便番号";
        
        public const string ITEM_TITLE_ADDRESSK = "住所（カナ）";
        
        public const string ITEM_TITLE_ADDRESSC = "住所（漢字）";
        
        public const string ITEM_TITLE_SHIFTCD_A = "シフトコード（住所）";
        
        public const string ITEM_TITLE_JIMUKBN = "事務区分";
        
        public const string ITEM_TITLE_YOBI2 = "予備（２桁）";

        //▲非所得

        //●所得申請情報

        //データ項目名

        //固定
        public const string ITEM_TITLE_YOBI10 = "予備（１０桁）";
        
        /// <summary>
        /// Same text as ITEM_TITLE_PROVEINCOMEYH among the header titles, so an error built from
        /// either title reads identically to the user.
        /// </summary>
        public const string ITEM_TITLE_SYOTOKUSYOMEITAISYODATE = "所得証明対象年";
        
        public const string ITEM_TITLE_SYOTOKUSYOMEIYMD = "所得証明年月日";

        //▲所得

        //●障害給付金申請情報(マスタ項目)

        //項目名
        
        public const string ITEM_TITLE_SYOTOKUJYOHOU1 = "所得情報設定表示１";
        
        /// <summary>
        /// The three income-information display titles differ only in their final full-width digit.
        /// </summary>
        public const string ITEM_TITLE_SYOTOKUJYOHOU2 = "所得情報設定表示２";
        
        public const string ITEM_TITLE_SYOTOKUJYOHOU3 = "所得情報設定表示３";
        
        /// <summary>
        /// The disability or survivor titles are written as a path, category／subcategory／item,
        /// using the full-width slash U+FF0F. Splitting them needs '／', not the ASCII '/'.
        /// </summary>
        public const string ITEM_TITLE_SEITAIKAZEIKBN = "老齢の事務に係る所得情報等／世帯課税区分";
        
        public const string ITEM_TITLE_ZENNENSYOTOKUGOUKEI1 = "老齢の事務に係る所得情報等／前年所得合計額１";
        
        public const string ITEM_TITLE_ZENNENSYOTOKUGOUKEI2 = "障害又は遺族の事務に係る所得情報等／前年の所得／前年所得合計額２";
        
        public const string ITEM_TITLE_ZASSONKOUJYOGAKU = "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／雑損控除額";
        
        public const string ITEM_TITLE_IRYOHIKOUJYOGAKU = "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／医療費控除額";
        
        public const string ITEM_TITLE_SHAKAIHOKENRYOU = "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／社会保険料控除額";
        
        public const string ITEM_TITLE_SHOUKIBOKIGYOKYOSAI = "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／小規模企業共済掛金控除額";
        
        public const string ITEM_TITLE_HAIGUSHATOKUBETSU = "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／配偶者特別控除額";
        
        public const string ITEM_TITLE_MENJYOSYOTOKUGAKU = "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／免除所得額";
        
        public const string ITEM_TITLE_SHOGAISYAKOUJYO = "障害又は遺族の事務に係る所得情報等／本人控除該当表示／障害者控除該当表示";
        
        public const string ITEM_TITLE_TOKUBETSUSHOGAISYA = "障害又は遺族の事務に係る所得情報等／本人控除該当表示／特別障害者控除該当表示";
        
        public const string ITEM_TITLE_KAHUKOUJYO = "障害又は遺族の事務に係る所得情報等／本人控除該当表示／寡婦（夫）控除該当表示";
        
        public const string ITEM_TITLE_KAHUKOUJYOTOKUREI = "障害又は遺族の事務に係る所得情報等／本人控除該当表示／寡婦（夫）控除特例該当表示";
        
        public const string ITEM_TITLE_KINROUGAKUSEI = "障害又は遺族の事務に係る所得情報等／本人控除該当表示／勤労学生控除該当表示";
        
        public const string ITEM_TITLE_KOUJOUTAISYOUHAIGUSYA = "障害又は遺族の事務に係る所得情報等／扶養親族等の数／控除対象配偶者扶養親族人数";
        
        public const string ITEM_TITLE_ROUJINKOUJYOUTAISHOHAIGUSYA = "障害又は遺族の事務に係る所得情報等／扶養親族等の数／老人控除対象配偶者老人扶養親族人数";
        
        public const string ITEM_TITLE_SHOGAISYAKOUJYOTAISYOU = "障害又は遺族の事務に係る所得情報等／扶養親族等の数／障害者控除対象配偶者扶養親族人数";
        
        public const string ITEM_TITLE_TOKUBETSUSHOGAIHAIGU = "障害又は遺族の事務に係る所得情報等／扶養親族等の数／特別障害者控除対象配偶者扶養親族人数";
        
        public const string ITEM_TITLE_TOKUTEIHUYOU = "障害又は遺族の事務に係る所得情報等／扶養親族等の数／特定扶養親族人数";
        
        public const string ITEM_TITLE_FROM16TO19 = "障害又は遺族の事務に係る所得情報等／扶養親族等の数／１６歳以上１９歳未満扶養親族人数";
        //▲障害

        //●障害／遺族

        //合計件数

        public const string ITEM_TITLE_GOUKEI = "合計件数";
        //▲障害／遺族

        //２０１０年度対応終わり


        //年度バージョン切り替え用２００７年４月
        public const string YM_H1910 = "2007";  //平成１９年１０月以前

        /// <summary>
        /// The year strings are four digits, so they sort the same as text and as numbers. In the
        /// Heisei calendar, H19 is 2007, H20 is 2008 and H21 is 2009.
        /// </summary>
        public const string YM_H20 = "2008";  //平成２０年４月以降

        //２０１１年度対応開始（年度バージョン切り替え用）

        public const string YM_H21 = "2009"; //平成２１年４月以降

        //再入力時用
        public const string YM_0101 = "0101";  //バージョン０１−０１

        //再入力時用
        public const string YM_0201 = "0201";  //バージョン０２−０１

        //再入力時用
        public const string YM_0301 = "0301";  //バージョン０３−０１

        //再入力時用
        public const string YM_0401 = "0401";  //バージョン０４−０１

        //再入力時用
        public const string YM_0501 = "0501";  //バージョン０５−０１

        //再入力時用
        public const string YM_0601 = "0601";  //バージョン０６−０１

        //再入力時用（区分追加）
        public const string YM_0602 = "0602";  //バージョン０６−０２

        //再入力時用
        public const string YM_0701 = "0701";  //バージョン０７−０１

        //再入力時用
        public const string YM_0801 = "0801";  //バージョン０８−０１

        //再入力時用
        public const string YM_0901 = "0901";  //バージョン０９−０１

        //再入力時用
        public const string YM_1001 = "1001";  //バージョン１０−０１

        //再入力時用
        public const string YM_1101 = "1101";  //バージョン１１−０１

        //再入力時用
        public const string YM_1201 = "1201";  //バージョン１２−０１

        //２０１１年度対応終わり

        public struct fileDbData
        {
            /// <summary>
            /// fileDbData is a struct and is copied on assignment. Incrementing counts on a copy
            /// taken from an array element held in a local variable, or from a list element, leaves
            /// the stored value unchanged.
            /// </summary>
            public string zeroFlg; //ゼロフラグ
            public int fCount; //ファイル件数
            public int kCount; //レコード件数
            public int warCount; //エラー件数
            public int iraiCount; //依頼書発行件数
            /// <summary>
            /// The amount is an int. Above int.MaxValue (2,147,483,647) it wraps to a negative
            /// value under C#'s default unchecked arithmetic instead of throwing.
            /// </summary>
            public int kingakuCount; //算定額
            public string err100;
        } ;

        /// <summary>
        /// Year-month values stored as yyyymm integers compare in date order, for example 200703
        /// &lt; 200804. STR_DATA_200804 is the same value as text, for comparisons made against
        /// strings.
        /// </summary>
        public const int DATE_200703 = 200703;
        public const int DATA_200804 = 200804;
        public const string STR_DATA_200804 = "200804";

        //----エラーコードの定数
        public const string MSGID = "処理が異常終了しました。";
                                              
        /// <summary>
        /// These texts are complete sentences shown as they stand, unlike KCA_NOTFOUNDFILE below,
        /// which is a fragment.
        /// </summary>
        public const string KCA_PROC_START = "処理が開始しました。";
                           
        public const string KCA_PROC_END = "処理が正常終了しました。";
                               
        public const string KCA_INPUT_PARAMETER = "入力パラメータにエラーがあります。";
        
        /// <summary>
        /// Begins with a particle, so it is a suffix: "PRR01.xml" + KCA_NOTFOUNDFILE yields
        /// "PRR01.xmlが存在しません。", meaning the named item does not exist.
        /// </summary>
        public const string KCA_NOTFOUNDFILE = "が存在しません。";
                                 

        //----1ページの最大表示件数の定数
        public const int PAGE_MAX_LIST = 8;

        /// <summary>
        /// Page counts come from ceiling division. With 8 list rows per page, 20 rows need (20 + 7)
        /// / 8 = 3 pages. With 5 errors per page, 12 errors need (12 + 4) / 5 = 3 pages.
        /// </summary>
        public const int PAGE_MAX_ERROR = 5;

        public const int FAILE_COUNT_PLUS = 2;

        public const int DATA_LENGTH = 500;

        //エラー内容を保持する
        public struct getHeaderData
        {
            /// <summary>
            /// A new getHeaderData has null strings, zero counts and false flags until its fields
            /// are filled.
            /// </summary>
            public string MediaCD;          //媒体コード
            public string NenkinCD;               //年金保険者コード
            public string SeidoCD;                //制度コード
            public int RecordCount;         //度数(レコード件数)              
            public int ErrItemCount;        //請求金額・総件数のエラー表示用（CNT023用）
            public int NormalRecordCount;   //正常レコード件数
            public int ErrRecordCount;      //エラーレコード件数
            public string ErrCode;                //エラーコード
            public string ErrMsg;                 //エラー内容
            public string ErrCodeTsu;             //通知内容コード
            public string ErrMsgTsu;              //通知内容コードのエラー内容
            public string ReceiveDate;            //受領年月
            public string PrefectureName;         //都道府県名
            public int iAll;                //関連チェック継続判定用
            /// <summary>
            /// A second code-and-message slot beside ErrCodeTsu and ErrMsgTsu, so two notice-code
            /// errors can be held at once.
            /// </summary>
            public string ErrCodeTsu2;
            public string ErrMsgTsu2;
            public bool isZenken;
            public bool is6Err;

        } ;

        //---エラーリストを保持する構造体
        public struct getListData
        {
            /// <summary>
            /// One row of the error list per notice content, holding its processed, total, normal
            /// and error counts as ints.
            /// </summary>
            public string TsuchiNaiyou;           //通知内容
            public int CheckCount;          //処理件数
            public int RecordCount;         //度数(レコード件数)              
            public int NormalRecordCount;   //正常レコード件数
            public int ErrRecordCount;      //エラーレコード件数
        } ;

        //---データファイル情報を保持する構造体
        public struct getControlData
        {
            /// <summary>
            /// getControlData holds a data file's descriptive fields as strings; only the record
            /// count is numeric.
            /// </summary>
            public string DataType;               //データ種別
            public string FileNameType;           //ファイル名種別
            public string MunicipalityCD;         //市町村コード
            public string MediaNo;                //媒体番号
            /// <summary>
            /// The creation date is kept as text, so it keeps any leading zeros exactly as read.
            /// </summary>
            public string CreateDate;             //作成年月日 ※ファイル名の世帯数を判別するために取っておく
            public string HokenNo;
            public string BaitaiNo;
            public int FileRecordCount;       //レコード件数
        } ;

        /// <summary>
        /// A bare file name resolves against the process's current directory unless it is joined to
        /// a folder first.
        /// </summary>
        public const string TEMPFILENAME = "errorTemp.txt";
        /// <summary>
        /// The limit of 100 is written into the text itself, so a different cap would also need
        /// this wording changed.
        /// </summary>
        public const string MESSAGE1 = "次のエラーは１００件以上発生しているため、１００件以降はエラーリストには表示されておりません。";

        /// <summary>
        /// Instance state rather than a constant, so a cancel request is visible only through the
        /// same PUC73Com object.
        /// </summary>
        public bool canceled = false;
        //-----環境設定フォルダのフルパスを入力する定数
        public const string LOG_FILE_PATH = "\\System\\Log\\"; //本番
        /// <summary>
        /// Both folder paths start and end with a backslash, which suits plain concatenation:
        /// "C:\\Base" + LOG_FILE_PATH + "x" + LOG_FILE_NAME gives
        /// "C:\\Base\\System\\Log\\x_PUC.log". Path.Combine would treat the leading backslash as
        /// rooted and drop the base folder. FILE_P_UCheck likewise starts with a backslash.
        /// </summary>
        public const string XML_FILE_PATH = "\\System\\ChkErrXml\\"; //本番

        //------iniファイルのパスを入力する定数
        public const string FILE_P_UCheck = "\\P_UCheck2.ini"; //本番

        //----ログファイル名の定数
        public const string LOG_FILE_NAME = "_PUC.log";

        /// <summary>
        /// These flags start false and nothing in this class resets them. Reusing one instance for
        /// a second file keeps the first file's result unless the flags are cleared.
        /// </summary>
        public bool SCheduleChkErrFlg;
        public bool CreateDateChkErrFlg;

        //所得情報設定表示     設定表示
        public const int intSHOTOKUJYOHOHYOJI0 = 0;
        /// <summary>
        /// The integer forms of the income-information display setting run from 0 to 4.
        /// </summary>
        public const int intSHOTOKUJYOHOHYOJI1 = 1;
        public const int intSHOTOKUJYOHOHYOJI2 = 2;
        public const int intSHOTOKUJYOHOHYOJI3 = 3;
        public const int intSHOTOKUJYOHOHYOJI4 = 4;

        /// <summary>
        /// The string forms run one further, to "5", which has no integer twin. They match values
        /// only by exact text, so "05" would match none of them.
        /// </summary>
        public const string strSHOTOKUJYOHOHYOJI0 = "0";
        public const string strSHOTOKUJYOHOHYOJI1 = "1";
        public const string strSHOTOKUJYOHOHYOJI2 = "2";
        public const string strSHOTOKUJYOHOHYOJI3 = "3";
        public const string strSHOTOKUJYOHOHYOJI4 = "4";
        public const string strSHOTOKUJYOHOHYOJI5 = "5";

    }
}
