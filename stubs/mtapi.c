/* A stand-in, written for this project, for the native client library mtapi.dll and the trading
   server behind it. Built into libmtapi.so, the name Mono looks up for "mtapi.dll". The server's
   state (accounts, securities, quotes, trade records, news, mail) is kept in memory in this same
   process, with no network. It has only the functions that MT3APIWrapped.vb calls, with the
   signatures and structure layouts declared there, and answers with RetEnum codes.

   Units: Volume counts hundredths of a lot, a lot being the security's contract size. A buy's
   profit is (close - open) x Volume / 100 x contract, a sell's the reverse, in the account's
   currency with no conversion. Margin of a position is Volume / 100 x contract x open price /
   leverage. Times are Unix seconds.

   Setting: the environment variable MTAPI_NEWS names the news feed, a text file with one item a
   line: topic, keywords and body separated by tabs. */
#define _GNU_SOURCE
#include <math.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

enum { RET_OK, RET_OK_NONE, RET_ERROR, RET_INVALID_DATA, RET_TECH_PROBLEM, RET_ACCOUNT_DISABLED,
       RET_BAD_ACCOUNT_INFO, RET_TIMEOUT, RET_BAD_PRICES, RET_MARKET_CLOSED, RET_TRADE_DISABLE,
       RET_NO_MONEY, RET_PRICE_CHANGED, RET_OFFQUOTES, RET_BROKER_BUSY, RET_OLD_VERSION,
       RET_MULTI_CONNECT, RET_NO_CONNECT, RET_NOT_ENOUGH_RIGHTS, RET_BAD_STOPS, RET_SKIPPED,
       RET_TOO_FREQUENT, RET_INVALID_VOLUME, RET_INVALID_HANDLE };
enum { OP_BUY, OP_SELL, OP_BUY_LIMIT, OP_SELL_LIMIT, OP_BUY_STOP, OP_SELL_STOP };
enum { UPDATE_BIDASK, UPDATE_NEWS, UPDATE_TRADES, UPDATE_MAIL, END_PUMPING };

static const char *const ERRORS[] = {
    "no error", "no error, nothing to do", "common error", "invalid data",
    "technical problem on the server", "account disabled", "invalid account information",
    "timeout", "invalid prices", "market closed", "trade disabled", "not enough money",
    "price changed", "off quotes", "broker busy", "old client version",
    "multiple connections", "no connection", "not enough rights", "invalid stops",
    "request skipped", "too frequent requests", "invalid volume", "invalid handle" };

#define VERSION 3
#define COMPANY "Stand-in Trading Server"
#define MAX_SESSIONS 16
#define MAX_BARS 1000
#define SLIPPAGE 8 /* points */

#pragma pack(push, 1)
typedef struct { int Login, IsDemo; char Name[64], Company[64];
                 double Balance, Equity, Credit, Margin, FreeMargin, Profit;
                 int MarginMode, MarginCall; unsigned char MarginType; int Allow_Flags, Leverage; } BriefUserInfo;
typedef struct { int CTM; double Open, Low, High, Close; int Vol; } RateInfo;
typedef struct { unsigned char Req_Code; int Order; char Symbol[8]; int Volume; unsigned char Cmd;
                 double Price, SL, TP; int CRC; } SendOrderInfo;
#pragma pack(pop)
typedef struct { int CTM; char Symbol[8]; double Bid, Ask; } TickInfo;
typedef struct { int Order, Login; char Symbol[8]; short Digits; unsigned char Cmd; int Volume, Open_Time;
                 double Open_Price; int Close_Time; double Close_Price, SL, TP, Commission,
                 Agent_Commission, Storage, Profit; char Comment[32]; } TradeRecord;
typedef struct { int Login; char Password[16], PhonePassword[16], Name[64], Group[16], Country[32],
                 City[32], State[32], Zipcode[16], Address[32], Phone[32], Email[32], Unused[72];
                 int Leverage; double Balance; char Reserved[20]; } DemoAccountInfo;
typedef struct { char CTM[20], Topic[256], Keywords[256]; int Len; char *Body; int Key, NewKey; } NewsTopic;
typedef struct { short Hours[12]; int Times[6]; } ConSession;
typedef struct { char Name[8], Description[64], Source[8], SecName[16];
                 int Type, Logging, Indirect, Filter, Trade, Spread, ExeMode, count, Realtime, Swap_Type;
                 double SLong, SShort; int Digits; double Contract; int Margin_Mode;
                 double InitialMargin, Maintenance, Hedged, Margin_Divider, Point, Multiply; int Stops;
                 double TickValue, TickValue2, TickSize; int Starting, Expiration; ConSession Days[7];
                 int Unused[16]; void *NextConSecurity; } ConSecurity;

/* The server's securities; each bid is one function of the time (bid_at). */
static const struct { const char *name, *description; int digits; double point, contract; int spread; double start; } SEC[] = {
    { "EURUSD", "Euro vs US Dollar", 4, 0.0001, 100000, 2, 1.0850 },
    { "GBPUSD", "Great Britain Pound vs US Dollar", 4, 0.0001, 100000, 3, 1.2650 },
    { "USDJPY", "US Dollar vs Japanese Yen", 2, 0.01, 100000, 3, 149.50 },
    { "USDCHF", "US Dollar vs Swiss Franc", 4, 0.0001, 100000, 4, 0.8800 } };
#define NSEC (int)(sizeof SEC / sizeof *SEC)

typedef struct { int login, leverage, changes; char password[64], phone[16], name[64], *mail; double balance; } Account;
typedef struct {
    int used, connected, login, refreshed, pumping, stop, news_seen, news_posted, trades_seen, mail_waiting;
    void *wnd, *domain; unsigned msg; pthread_t clock;
    int watched[NSEC]; double last[NSEC];
    TickInfo *ticks; int nticks;
} Session;

static pthread_mutex_t mx = PTHREAD_MUTEX_INITIALIZER;
static Session sessions[MAX_SESSIONS];
static Account *accounts;
static TradeRecord *records; /* open ones have Close_Time 0 */
static NewsTopic *news;      /* the item with Key k is news[k - 1] */
static int naccounts, nrecords, nnews, next_login = 500001, next_ticket = 1001;
static long news_offset;
static char workdir[4096];

/* Mono's embedding API, exported by the mono executable that loads this library. */
extern void *mono_domain_get(void), *mono_thread_attach(void *), *mono_thread_current(void),
    *mono_image_loaded(const char *), *mono_class_from_name(void *, const char *, const char *),
    *mono_class_get_method_from_name(void *, const char *, int), *mono_runtime_invoke(void *, void *, void **, void **);
extern void mono_thread_detach(void *), *mono_threads_enter_gc_safe_region_unbalanced(void **),
    mono_threads_exit_gc_safe_region_unbalanced(void *, void **);

/* ---- market ---- */

static int symbol(const char *name)
{
    for (int i = 0; i < NSEC; i++)
        if (name && !strcmp(SEC[i].name, name))
            return i;
    return -1;
}

static double rounded(int i, double v) { double f = pow(10, SEC[i].digits); return round(v * f) / f; }

/* A slow daily and hourly wave, and two small fast ones so that the price moves every few seconds
   but no more than a few points within them. */
static double bid_at(int i, long t)
{
    double x = (double)t + 977.0 * i, w = 2 * M_PI;
    return rounded(i, SEC[i].start + SEC[i].point * (60 * sin(w * x / 86400) + 30 * sin(w * x / 3600)
                                                     + 1.5 * sin(w * x / 13) + sin(w * x / 5)));
}

static double ask_at(int i, long t) { return rounded(i, bid_at(i, t) + SEC[i].spread * SEC[i].point); }

static long align(long t, long period) { return t - ((t % period) + period) % period; }

/* Hands a malloc'd array of n items to the caller, or a null pointer when there are none. */
static void *handover(void *p, int n, int *count)
{
    *count = n;
    if (!n) { free(p); p = NULL; }
    return p;
}

/* ---- accounts and trade records ---- */

static Account *account(int login)
{
    for (int i = 0; i < naccounts; i++)
        if (accounts[i].login == login)
            return &accounts[i];
    return NULL;
}

static int buyish(int cmd) { return cmd % 2 == 0; }

static double close_price(const TradeRecord *r)
{
    int i = symbol(r->Symbol);
    return buyish(r->Cmd) ? bid_at(i, time(NULL)) : ask_at(i, time(NULL));
}

static double profit(const TradeRecord *r, double close, int volume)
{
    double p = (buyish(r->Cmd) ? close - r->Open_Price : r->Open_Price - close) * volume / 100.0 * SEC[symbol(r->Symbol)].contract;
    return round(p * 100) / 100;
}

static double margin(int i, int volume, double price, int leverage) { return volume / 100.0 * SEC[i].contract * price / leverage; }

static int stops_ok(int cmd, double price, double sl, double tp)
{
    return buyish(cmd) ? (!sl || sl < price) && (!tp || tp > price) : (!sl || sl > price) && (!tp || tp < price);
}

static int slipped(int i, double price, double market) { return round(fabs(price - market) / SEC[i].point) > SLIPPAGE; }

static TradeRecord *open_record(const Account *a, int ticket)
{
    for (int i = 0; i < nrecords; i++)
        if (records[i].Order == ticket && records[i].Login == a->login && !records[i].Close_Time)
            return &records[i];
    return NULL;
}

static void add_record(const TradeRecord *r)
{
    records = realloc(records, (nrecords + 1) * sizeof *records);
    records[nrecords++] = *r;
}

static void summary(const Account *a, BriefUserInfo *b)
{
    memset(b, 0, sizeof *b);
    b->Login = a->login;
    b->IsDemo = 1;
    snprintf(b->Name, sizeof b->Name, "%s", a->name);
    snprintf(b->Company, sizeof b->Company, "%s", COMPANY);
    b->Balance = a->balance;
    b->Leverage = a->leverage;
    for (int i = 0; i < nrecords; i++) {
        TradeRecord *r = &records[i];
        if (r->Login == a->login && !r->Close_Time && r->Cmd <= OP_SELL) {
            b->Profit += profit(r, close_price(r), r->Volume);
            b->Margin += margin(symbol(r->Symbol), r->Volume, r->Open_Price, a->leverage);
        }
    }
    b->Equity = b->Balance + b->Profit;
    b->FreeMargin = b->Equity - b->Margin;
}

/* Closes volume of the position r at price into the history; the rest stays open. */
static void close_part(Account *a, TradeRecord *r, int volume, double price)
{
    TradeRecord h = *r;
    h.Volume = volume;
    h.Close_Time = time(NULL);
    h.Close_Price = price;
    h.Profit = profit(r, price, volume);
    a->balance += h.Profit;
    a->changes++;
    if ((r->Volume -= volume))
        add_record(&h);
    else
        *r = h;
}

/* ---- news and mail ---- */

static char *next_field(char *s)
{
    char *tab = strchr(s, '\t');
    if (!tab)
        return s + strlen(s);
    *tab = 0;
    return tab + 1;
}

/* Publishes each line that was added to the news file since it was last read. */
static void read_news(void)
{
    const char *path = getenv("MTAPI_NEWS");
    FILE *f = path ? fopen(path, "r") : NULL;
    char *line = NULL;
    size_t size = 0;
    if (!f)
        return;
    fseek(f, news_offset, SEEK_SET);
    while (getline(&line, &size, f) > 0 && strchr(line, '\n')) {
        time_t t = time(NULL);
        char *keywords, *body;
        news_offset = ftell(f);
        line[strcspn(line, "\r\n")] = 0;
        keywords = next_field(line);
        body = next_field(keywords);
        news = realloc(news, (nnews + 1) * sizeof *news);
        NewsTopic *n = memset(&news[nnews++], 0, sizeof *news);
        strftime(n->CTM, sizeof n->CTM, "%Y.%m.%d %H:%M:%S", gmtime(&t));
        snprintf(n->Topic, sizeof n->Topic, "%s", line);
        snprintf(n->Keywords, sizeof n->Keywords, "%s", keywords);
        n->Body = strdup(body);
        n->Len = strlen(body);
        n->Key = nnews;
        n->NewKey = 1;
    }
    free(line);
    fclose(f);
}

static void deliver_welcome(Session *s, Account *a)
{
    char cwd[4096], path[4200];
    FILE *f;
    snprintf(path, sizeof path, "%s/welcome-%d.txt", *workdir ? workdir : getcwd(cwd, sizeof cwd), a->login);
    if (!(f = fopen(path, "w")))
        return;
    fprintf(f, "From: %s\nTo: %d\nSubject: Welcome\n\nDear %s,\nyour demo account %d is open with leverage 1:%d and a balance of %.2f.\n",
            COMPANY, a->login, a->name, a->login, a->leverage, a->balance);
    fclose(f);
    a->mail = strdup(path);
    s->mail_waiting = 1;
}

/* ---- pumping ---- */

/* Posts kind to the window through Mono's own PostMessage; a window that is gone only makes
   it throw, and the exception is dropped here. */
static void post(void *wnd, unsigned msg, int kind)
{
    void *image = mono_image_loaded("System.Windows.Forms"), *klass, *method, *exc = NULL;
    intptr_t hwnd = (intptr_t)wnd, wparam = kind, lparam = 0;
    int message = (int)msg;
    void *args[] = { &hwnd, &message, &wparam, &lparam };
    if (image && (klass = mono_class_from_name(image, "System.Windows.Forms", "XplatUI"))
        && (method = mono_class_get_method_from_name(klass, "PostMessage", 4)))
        mono_runtime_invoke(method, NULL, args, &exc);
}

/* One round of the session's clock: what changed since the last round. */
static int clock_round(Session *s, int *kinds)
{
    time_t t = time(NULL);
    int n = 0, ticked = 0;
    Account *a = account(s->login);
    for (int i = 0; i < NSEC; i++) {
        double bid = bid_at(i, t);
        if (s->watched[i] && bid != s->last[i]) {
            s->ticks = realloc(s->ticks, (s->nticks + 1) * sizeof *s->ticks);
            TickInfo *k = memset(&s->ticks[s->nticks++], 0, sizeof *s->ticks);
            k->CTM = t;
            strcpy(k->Symbol, SEC[i].name);
            k->Bid = s->last[i] = bid;
            k->Ask = ask_at(i, t);
            ticked = 1;
        }
    }
    if (ticked)
        kinds[n++] = UPDATE_BIDASK;
    read_news();
    if (s->news_posted < nnews) {
        s->news_posted = nnews;
        kinds[n++] = UPDATE_NEWS;
    }
    if (a && s->trades_seen != a->changes) {
        s->trades_seen = a->changes;
        kinds[n++] = UPDATE_TRADES;
    }
    if (s->mail_waiting) {
        s->mail_waiting = 0;
        kinds[n++] = UPDATE_MAIL;
    }
    return n;
}

/* The session's clock: a round about once a second; END_PUMPING once when told to stop.
   Outside its posts it stays in a GC-safe region, so Mono's collector need not stop it. */
static void *clock_main(void *arg)
{
    Session *s = arg;
    void *stack, *cookie;
    mono_thread_attach(s->domain);
    cookie = mono_threads_enter_gc_safe_region_unbalanced(&stack);
    for (int tick = 1, stop = 0; !stop; tick++) {
        int kinds[5], n = 0;
        usleep(100000);
        pthread_mutex_lock(&mx);
        if ((stop = s->stop))
            kinds[n++] = END_PUMPING;
        else if (tick % 10 == 0)
            n = clock_round(s, kinds);
        void *wnd = s->wnd;
        unsigned msg = s->msg;
        pthread_mutex_unlock(&mx);
        if (!n)
            continue;
        mono_threads_exit_gc_safe_region_unbalanced(cookie, &stack);
        for (int k = 0; k < n; k++)
            post(wnd, msg, kinds[k]);
        cookie = mono_threads_enter_gc_safe_region_unbalanced(&stack);
    }
    mono_threads_exit_gc_safe_region_unbalanced(cookie, &stack);
    mono_thread_detach(mono_thread_current());
    return NULL;
}

/* Stops the session's clock; called with the server locked, which it lets go while it waits. */
static void end_pumping(Session *s)
{
    if (!s->pumping)
        return;
    s->pumping = 0;
    s->stop = 1;
    pthread_mutex_unlock(&mx);
    pthread_join(s->clock, NULL);
    pthread_mutex_lock(&mx);
}

/* ---- the calls, each on the session of its handle with the server locked ---- */

static int connect_(Session *s, const char *server, int port)
{
    if (!server || !*server || port < 1 || port > 65535)
        return RET_INVALID_DATA;
    s->connected = 1;
    return RET_OK;
}

static int disconnect(Session *s)
{
    if (!s->connected)
        return RET_OK_NONE;
    end_pumping(s);
    s->connected = s->login = 0;
    return RET_OK;
}

static int open_demo(Session *s, DemoAccountInfo *d)
{
    static unsigned seed;
    Account *a;
    if (!s->connected)
        return RET_NO_CONNECT;
    if (!*d->Name || d->Leverage <= 0 || d->Balance <= 0)
        return RET_INVALID_DATA;
    if (!seed)
        seed = time(NULL) ^ getpid();
    accounts = realloc(accounts, (naccounts + 1) * sizeof *accounts);
    a = memset(&accounts[naccounts++], 0, sizeof *accounts);
    a->login = next_login++;
    a->leverage = d->Leverage;
    a->balance = d->Balance;
    snprintf(a->name, sizeof a->name, "%s", d->Name);
    for (int i = 0; i < 8; i++)
        a->password[i] = "abcdefghijkmnpqrstuvwxyz23456789"[rand_r(&seed) % 32];
    for (int i = 0; i < 6; i++)
        a->phone[i] = '0' + rand_r(&seed) % 10;
    d->Login = a->login;
    strcpy(d->Password, a->password);
    strcpy(d->PhonePassword, a->phone);
    return RET_OK;
}

static int login(Session *s, int number, const char *password)
{
    Account *a = account(number);
    if (!s->connected)
        return RET_NO_CONNECT;
    if (!a || !password || strcmp(a->password, password))
        return RET_BAD_ACCOUNT_INFO;
    s->login = number;
    s->trades_seen = a->changes;
    if (!a->mail)
        deliver_welcome(s, a);
    return RET_OK;
}

static int change_password(Session *s, const char *password)
{
    Account *a = account(s->login);
    if (!a)
        return RET_NOT_ENOUGH_RIGHTS;
    if (!password || !*password)
        return RET_INVALID_DATA;
    snprintf(a->password, sizeof a->password, "%s", password);
    return RET_OK;
}

static int prices(Session *s, const char *name, int lots, double *bid, double *ask)
{
    int i = symbol(name);
    time_t t = time(NULL);
    if (!s->connected)
        return RET_NO_CONNECT;
    if (i < 0)
        return RET_INVALID_DATA;
    if (lots <= 0)
        return RET_INVALID_VOLUME;
    *bid = bid_at(i, t);
    *ask = ask_at(i, t);
    return RET_OK;
}

/* The bars of period minutes from fromtime up to the one that holds now, the newest MAX_BARS. */
static RateInfo *rates(Session *s, const char *name, int period, int fromtime, int *count)
{
    int i = symbol(name), n;
    long t = time(NULL), size = period * 60L, step = period < 60 ? period : 60, first, last;
    RateInfo *out;
    if (!s->connected || i < 0 || period <= 0 || (first = align(fromtime, size)) > (last = align(t, size)))
        return NULL;
    if ((last - first) / size >= MAX_BARS)
        first = last - (MAX_BARS - 1) * size;
    n = (last - first) / size + 1;
    out = calloc(n, sizeof *out);
    for (int k = 0; k < n; k++) {
        RateInfo *r = &out[k];
        long start = first + k * size, end = start + size - 1 < t ? start + size - 1 : t;
        r->CTM = start;
        r->Open = r->Low = r->High = bid_at(i, start);
        for (long x = start; ; x = x + step < end ? x + step : end) {
            r->Close = bid_at(i, x);
            r->Low = fmin(r->Low, r->Close);
            r->High = fmax(r->High, r->Close);
            r->Vol++;
            if (x == end)
                break;
        }
    }
    return handover(out, n, count);
}

static int send_order(Session *s, SendOrderInfo *o)
{
    Account *a = account(s->login);
    int i = symbol(o->Symbol);
    time_t t = time(NULL);
    BriefUserInfo b;
    TradeRecord r;
    if (!a)
        return RET_NOT_ENOUGH_RIGHTS;
    if (o->Cmd > OP_SELL_STOP || i < 0)
        return RET_INVALID_DATA;
    if (o->Volume <= 0)
        return RET_INVALID_VOLUME;
    double market = buyish(o->Cmd) ? ask_at(i, t) : bid_at(i, t);
    int below = o->Cmd == OP_BUY_LIMIT || o->Cmd == OP_SELL_STOP;
    if (o->Cmd <= OP_SELL && slipped(i, o->Price, market))
        return RET_PRICE_CHANGED;
    if (o->Cmd > OP_SELL && (below ? o->Price >= market : o->Price <= market))
        return RET_BAD_PRICES;
    if (!stops_ok(o->Cmd, o->Price, o->SL, o->TP))
        return RET_BAD_STOPS;
    summary(a, &b);
    if (o->Cmd <= OP_SELL && margin(i, o->Volume, o->Price, a->leverage) > b.FreeMargin)
        return RET_NO_MONEY;
    memset(&r, 0, sizeof r);
    r.Order = o->Order = next_ticket++;
    r.Login = a->login;
    strcpy(r.Symbol, SEC[i].name);
    r.Digits = SEC[i].digits;
    r.Cmd = o->Cmd;
    r.Volume = o->Volume;
    r.Open_Time = t;
    r.Open_Price = o->Price;
    r.SL = o->SL;
    r.TP = o->TP;
    add_record(&r);
    a->changes++;
    return RET_OK;
}

static int delete_order(Session *s, int order)
{
    Account *a = account(s->login);
    TradeRecord *r = a ? open_record(a, order) : NULL;
    if (!a)
        return RET_NOT_ENOUGH_RIGHTS;
    if (!r || r->Cmd <= OP_SELL)
        return RET_INVALID_DATA;
    r->Close_Time = time(NULL);
    r->Close_Price = close_price(r);
    a->changes++;
    return RET_OK;
}

static int modify_order(Session *s, int order, double price, double sl, double tp)
{
    Account *a = account(s->login);
    TradeRecord *r = a ? open_record(a, order) : NULL;
    if (!a)
        return RET_NOT_ENOUGH_RIGHTS;
    if (!r)
        return RET_INVALID_DATA;
    if (!stops_ok(r->Cmd, r->Cmd > OP_SELL ? price : close_price(r), sl, tp))
        return RET_BAD_STOPS;
    if (r->Cmd > OP_SELL)
        r->Open_Price = price;
    r->SL = sl;
    r->TP = tp;
    a->changes++;
    return RET_OK;
}

static int close_order(Session *s, int order, double price, int volume)
{
    Account *a = account(s->login);
    TradeRecord *r = a ? open_record(a, order) : NULL;
    if (!a)
        return RET_NOT_ENOUGH_RIGHTS;
    if (!r || r->Cmd > OP_SELL)
        return RET_INVALID_DATA;
    if (volume <= 0 || volume > r->Volume)
        return RET_INVALID_VOLUME;
    if (slipped(symbol(r->Symbol), price, close_price(r)))
        return RET_PRICE_CHANGED;
    close_part(a, r, volume, price);
    return RET_OK;
}

static int close_by(Session *s, int order, int byorder)
{
    Account *a = account(s->login);
    TradeRecord *o = a ? open_record(a, order) : NULL, *b = a ? open_record(a, byorder) : NULL;
    if (!a)
        return RET_NOT_ENOUGH_RIGHTS;
    if (!o || !b || o->Cmd > OP_SELL || b->Cmd > OP_SELL || o->Cmd == b->Cmd || strcmp(o->Symbol, b->Symbol))
        return RET_INVALID_DATA;
    int volume = o->Volume < b->Volume ? o->Volume : b->Volume;
    close_part(a, o, volume, b->Open_Price);
    b = open_record(a, byorder);
    close_part(a, b, volume, b->Open_Price);
    return RET_OK;
}

static TradeRecord *trade_records(Session *s, BriefUserInfo *b, int *count)
{
    Account *a = account(s->login);
    TradeRecord *out;
    int n = 0;
    if (!a)
        return NULL;
    summary(a, b);
    out = malloc((nrecords + 1) * sizeof *out);
    for (int i = 0; i < nrecords; i++) {
        TradeRecord *r = &records[i];
        if (r->Login == a->login && !r->Close_Time) {
            out[n] = *r;
            if (r->Cmd <= OP_SELL)
                out[n].Profit = profit(r, out[n].Close_Price = close_price(r), r->Volume);
            n++;
        }
    }
    return handover(out, n, count);
}

static TradeRecord *trade_history(Session *s, int from, int to, int *count)
{
    Account *a = account(s->login);
    TradeRecord *out;
    int n = 0;
    if (!a)
        return NULL;
    out = malloc((nrecords + 1) * sizeof *out);
    for (int i = 0; i < nrecords; i++)
        if (records[i].Login == a->login && records[i].Close_Time && records[i].Close_Time >= from && records[i].Close_Time <= to)
            out[n++] = records[i];
    return handover(out, n, count);
}

static int refresh_securities(Session *s)
{
    if (!s->connected)
        return RET_NO_CONNECT;
    s->refreshed = 1;
    return RET_OK;
}

static ConSecurity *securities(Session *s, int *count)
{
    ConSecurity *out = calloc(NSEC, sizeof *out);
    for (int i = 0; i < NSEC; i++) {
        snprintf(out[i].Name, sizeof out[i].Name, "%s", SEC[i].name);
        snprintf(out[i].Description, sizeof out[i].Description, "%s", SEC[i].description);
        out[i].Digits = SEC[i].digits;
        out[i].Point = SEC[i].point;
        out[i].Contract = SEC[i].contract;
        out[i].Spread = SEC[i].spread;
        out[i].Trade = out[i].Realtime = 1; /* trading allowed, real-time quotes */
    }
    return handover(out, s->refreshed ? NSEC : 0, count);
}

static int watch(Session *s, const char *name, int on)
{
    int i = symbol(name);
    if (!s->connected)
        return RET_NO_CONNECT;
    if (i < 0 || (!on && !s->watched[i]))
        return RET_INVALID_DATA;
    s->watched[i] = on;
    s->last[i] = 0;
    return RET_OK;
}

static int set_pumping(Session *s, void *wnd, unsigned msg)
{
    if (!s->connected)
        return RET_NO_CONNECT;
    s->wnd = wnd;
    s->msg = msg;
    if (!s->pumping) {
        s->domain = mono_domain_get(); /* the caller's application domain, where its window lives */
        s->pumping = 1;
        s->stop = 0;
        pthread_create(&s->clock, NULL, clock_main, s);
    }
    return RET_OK;
}

static TickInfo *ticks(Session *s, int *count)
{
    TickInfo *out = s->ticks;
    int n = s->nticks;
    s->ticks = NULL;
    s->nticks = 0;
    return handover(out, n, count);
}

static NewsTopic *last_news(Session *s, int *count)
{
    int n = nnews - s->news_seen;
    NewsTopic *out = malloc((n + 1) * sizeof *out);
    for (int k = 0; k < n; k++) {
        out[k] = news[s->news_seen + k];
        out[k].Body = strdup(out[k].Body);
    }
    s->news_seen = nnews;
    return handover(out, n, count);
}

static int last_mail(Session *s, char **path, int *length)
{
    Account *a = account(s->login);
    *path = strdup(a && a->mail ? a->mail : "");
    *length = strlen(*path);
    return *length ? RET_OK : RET_OK_NONE;
}

/* ---- exported ---- */

static Session *lock(int h)
{
    pthread_mutex_lock(&mx);
    return h >= 0 && h < MAX_SESSIONS && sessions[h].used ? &sessions[h] : NULL;
}

#define CALL(h, call) { Session *s = lock(h); int ret = s ? call : RET_INVALID_HANDLE; pthread_mutex_unlock(&mx); return ret; }
#define CALLP(h, count, call) { Session *s = lock(h); void *p = (*(count) = 0, s ? call : NULL); pthread_mutex_unlock(&mx); return p; }

int MtGetVersion(void) { return VERSION; }

int MtSetWorkingDirectory(const char *path)
{
    struct stat st;
    int ret = RET_INVALID_DATA;
    pthread_mutex_lock(&mx);
    if (path && !stat(path, &st) && S_ISDIR(st.st_mode) && realpath(path, workdir))
        ret = RET_OK;
    pthread_mutex_unlock(&mx);
    return ret;
}

int MtCreate(void)
{
    int h = -1;
    pthread_mutex_lock(&mx);
    for (int i = 0; i < MAX_SESSIONS && h < 0; i++)
        if (!sessions[i].used) {
            memset(&sessions[i], 0, sizeof *sessions);
            sessions[i].used = 1;
            sessions[i].news_seen = sessions[i].news_posted = nnews;
            h = i;
        }
    pthread_mutex_unlock(&mx);
    return h;
}

int MtDelete(int h)
{
    Session *s = lock(h);
    if (s) {
        end_pumping(s);
        free(s->ticks);
        memset(s, 0, sizeof *s);
    }
    pthread_mutex_unlock(&mx);
    return s ? RET_OK : RET_INVALID_HANDLE;
}

int MtConnect(int h, const char *server, int port) CALL(h, connect_(s, server, port))
int MtDisconnect(int h) CALL(h, disconnect(s))
int MtLogin(int h, int number, const char *password) CALL(h, login(s, number, password))
int MtOpenDemoAccount(int h, DemoAccountInfo *info) CALL(h, open_demo(s, info))
int MtChangePassword(int h, const char *password) CALL(h, change_password(s, password))
int MtGetPrices(int h, const char *name, int lots, double *bid, double *ask) CALL(h, prices(s, name, lots, bid, ask))
int MtSendOrder(int h, SendOrderInfo *o) CALL(h, send_order(s, o))
int MtDeleteOrder(int h, int order) CALL(h, delete_order(s, order))
int MtModifyOrder(int h, int order, double price, double sl, double tp) CALL(h, modify_order(s, order, price, sl, tp))
int MtCloseOrder(int h, int order, double price, int volume) CALL(h, close_order(s, order, price, volume))
int MtCloseByOrder(int h, int order, int byorder) CALL(h, close_by(s, order, byorder))
int MtRefreshSecurities(int h) CALL(h, refresh_securities(s))
int MtAddSymbol(int h, const char *name) CALL(h, watch(s, name, 1))
int MtHideSymbol(int h, const char *name) CALL(h, watch(s, name, 0))
int MtSetPumpingMode(int h, void *wnd, unsigned msg) CALL(h, set_pumping(s, wnd, msg))
int MtGetLastMail(int h, char **path, int *length) CALL(h, last_mail(s, path, length))
RateInfo *MtGetRates(int h, const char *name, int period, int fromtime, int *count) CALLP(h, count, rates(s, name, period, fromtime, count))
TradeRecord *MtGetTradeRecords(int h, BriefUserInfo *b, int *count) CALLP(h, count, trade_records(s, b, count))
TradeRecord *MtGetTradeHistory(int h, int from, int to, int *count) CALLP(h, count, trade_history(s, from, to, count))
ConSecurity *MtGetSecurities(int h, int *count) CALLP(h, count, securities(s, count))
TickInfo *MtGetUpdatedTickInfo(int h, int *count) CALLP(h, count, ticks(s, count))
NewsTopic *MtGetLastNews(int h, int *count) CALLP(h, count, last_news(s, count))

char *MtGetNewsBody(int h, int key)
{
    Session *s = lock(h);
    char *body = strdup(s && key >= 1 && key <= nnews ? news[key - 1].Body : "");
    pthread_mutex_unlock(&mx);
    return body;
}

char *MtGetErrorDescription(int code)
{
    return strdup(code >= 0 && code <= RET_INVALID_HANDLE ? ERRORS[code] : "unknown error");
}
